' Resets a Z-Wave interface's data by deleting its two database files, then raises the global
' ForceDisconnect flag after a short delay on a separate thread. IsRunningReset and
' LastResetStatus are module-level state shared by the three public functions. StartDataReset sets
' them, GetResetStatus reports whether the reset thread is still pending, and GetResetResult
' returns any deletion errors. Each function replies with a hand-built JSON object holding a
' single Response string.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Namespace HSPI_ZWave
Public Module AdvancedInterfaceFunctions

    ''' <summary>
    ''' Set True by StartDataReset and cleared by restart_plugin about three seconds later; a second
    ''' StartDataReset within that window is refused.
    ''' </summary>
    Public IsRunningReset As Boolean = False
    Public LastResetStatus As String = ""

    Public Function StartDataReset(ByVal interfaceId As String) As String
        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = BackupRestoreFunctions.GetInterfaceFromId(interfaceId)
        Dim sb As New StringBuilder

        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        ElseIf IsRunningReset Then
            ans = "Reset already running. Please try again later."
        Else
            LastResetStatus = ""
            IsRunningReset = True
            ' The save thread is halted before either database file is deleted.
            HSPI_ZWave.Database_Utils.StopSaveItemThread()

            Try
                System.IO.File.Delete(Util.FixPath(Globals.gExePath & "\Data\Z-Wave\Z-Wave2.db"))
            Catch ex As Exception
                sb.AppendLine(String.Format("Error while deleting Z-Wave database file : {0} --", ex.Message))
            End Try

            Try
                System.IO.File.Delete(Util.FixPath(Globals.gExePath & "\Data\Z-Wave\Z-Wave.db"))
            Catch ex As Exception
                sb.AppendLine(String.Format("Error while deleting backup Z-Wave database file : {0} --", ex.Message))
            End Try

            ' Empty when both deletes succeed, so GetResetResult then returns an empty Response.
            LastResetStatus = sb.ToString()

            Dim resetTread As New Thread(AddressOf restart_plugin)
            resetTread.Start()
        End If

        ' Double quotes are stripped because ans is concatenated straight into the JSON text; a
        ' quote would end the Response value early.
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"

    End Function

    Public Function GetResetStatus(ByVal interfaceId As String) As String
        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = BackupRestoreFunctions.GetInterfaceFromId(interfaceId)
        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        Else
            ans = IsRunningReset.ToString()
        End If
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"
    End Function

    Public Function GetResetResult(ByVal interfaceId As String) As String
        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = BackupRestoreFunctions.GetInterfaceFromId(interfaceId)
        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        ElseIf String.IsNullOrWhiteSpace(LastResetStatus) Then
            ans = ""
        Else
            ans = LastResetStatus
        End If
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"
    End Function


    Private Sub restart_plugin()
        ' IsRunningReset stays True through this three-second pause, and that is what
        ' GetResetStatus reports until ForceDisconnect is raised.
        Thread.Sleep(3000)
        Globals.ForceDisconnect = True
        IsRunningReset = False
    End Sub


End Module
End Namespace
