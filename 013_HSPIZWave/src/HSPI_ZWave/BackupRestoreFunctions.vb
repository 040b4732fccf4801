' Web-facing helpers for backing up and restoring a Z-Wave controller's network to files in the
' plugin's Data\Z-Wave folder. Every public function first resolves the interface through
' GetInterfaceFromId, then either builds an error message or does its work, and finally strips
' double quotes and wraps the text in a one-field JSON object. StartBackup and StartRestore check
' the file name with IsInZWaveDataFolder, then set the controller page's manage mode. They then
' hand the interface API and file name to a fresh ControllerFunction and call Start. GetFileList
' and GetDefaultFileName give the caller existing and suggested file names.
Option Strict On
Option Explicit On


Imports System.IO
Imports System.Web.Script.Serialization

Namespace HSPI_ZWave
Public Module BackupRestoreFunctions

    Public Function GetDefaultFileName(ByVal interfaceId As String) As String
        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = GetInterfaceFromId(interfaceId)
        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        Else
            ' On success Response carries the API's date-stamped file name instead of an error.
            ans = interfaceTarget.API.Get_ZWave_Filename_Append_Date()
        End If
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"
    End Function

    Public Function GetFileList(ByVal interfaceId As String) As String

        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = GetInterfaceFromId(interfaceId)
        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        Else
            Dim folder As String = Util.FixPath(Globals.gExePath & "\Data\Z-Wave")
            Dim files As String()

            ' The controller library string picks the extension: a library containing "6.01" or
            ' "4.05" lists *.zwave files, and any other lists *.nodes.
            If interfaceTarget.API.CTRL_ZWLibrary.Contains("6.01") Or interfaceTarget.API.CTRL_ZWLibrary.Contains("4.05") Then
                files = Directory.GetFiles(folder, "*.zwave", SearchOption.TopDirectoryOnly)
            Else
                files = Directory.GetFiles(folder, "*.nodes", SearchOption.TopDirectoryOnly)
            End If
            Dim howYouDoThis As List(Of String) = New List(Of String)
            For Each f As String In files
                ' get just the filename.
                howYouDoThis.Add(Path.GetFileName(f))
            Next

            ' Serialized as a JSON array whose quotes the Replace below then removes, so files
            ' a.zwave and b.zwave become [a.zwave,b.zwave] inside the Response string.
            ans = (New JavaScriptSerializer().Serialize(howYouDoThis))
        End If
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"
    End Function


    Public Function StartBackup(ByVal interfaceId As String, ByVal backupFile As String) As String
        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = GetInterfaceFromId(interfaceId)

        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        ElseIf Not IsInZWaveDataFolder(backupFile) Then
            ans = String.Format("Invalid backup file name {0}, cannot continue.", backupFile)
        Else
            ' Manage mode is set on both ControllersWebPage and the HSPI's ControllerPage, and
            ' MyManageModeInProgress is raised, before the ControllerFunction is built; Start is
            ' called last, once APITarget, Func and BRFilename are filled in.
            ControllersWebPage.ManageMode = ZW_ControllerConst.enumMM.ff_Network_Backup
            Globals.MyHSPI.ControllerPage.MyManageModeInProgress = True
            Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.ff_Network_Backup
            Globals.MyHSPI.ControllerPage.MyControllerFunc = New ControllerFunction
            Globals.MyHSPI.ControllerPage.MyControllerFunc.APITarget = interfaceTarget.API
            Globals.MyHSPI.ControllerPage.MyControllerFunc.Func = ZW_ControllerConst.enumMM.ff_Network_Backup
            Globals.MyHSPI.ControllerPage.MyControllerFunc.BRFilename = backupFile
            ' An empty Response here only means the backup was started; this function reports
            ' nothing about its outcome.
            Globals.MyHSPI.ControllerPage.MyControllerFunc.Start()
        End If
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"

    End Function

    Public Function StartRestore(ByVal interfaceId As String, ByVal restoreFile As String) As String
        Dim ans As String = ""
        Dim interfaceTarget As Interface_INI_Data = GetInterfaceFromId(interfaceId)

        If (interfaceTarget Is Nothing) Then
            ans = String.Format("Unable to find Z-Wave Interface with ID {0}, cannot continue.", interfaceId)
        ElseIf Not IsInZWaveDataFolder(restoreFile) Then
            ans = String.Format("Invalid restore file name {0}, cannot continue.", restoreFile)
        Else
            ' Same steps as StartBackup, with ff_Network_Restore in place of ff_Network_Backup and
            ' the restore file in BRFilename.
            ControllersWebPage.ManageMode = ZW_ControllerConst.enumMM.ff_Network_Restore
            Globals.MyHSPI.ControllerPage.MyManageModeInProgress = True
            Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.ff_Network_Restore
            Globals.MyHSPI.ControllerPage.MyControllerFunc = New ControllerFunction
            Globals.MyHSPI.ControllerPage.MyControllerFunc.APITarget = interfaceTarget.API
            Globals.MyHSPI.ControllerPage.MyControllerFunc.Func = ZW_ControllerConst.enumMM.ff_Network_Restore
            Globals.MyHSPI.ControllerPage.MyControllerFunc.BRFilename = restoreFile
            Globals.MyHSPI.ControllerPage.MyControllerFunc.Start()
        End If
        ans = ans.Replace("""", "")
        Return "{ ""Response"":""" & ans & """ }"

    End Function


    ''' <summary>
    ''' Returns True when the name, resolved against the Z-Wave data folder, lands inside that
    ''' folder.
    ''' </summary>
    Private Function IsInZWaveDataFolder(ByVal fileName As String) As Boolean
        If String.IsNullOrWhiteSpace(fileName) Then
            Return True
        End If
        Try
            Dim folder As String = Path.GetFullPath(Util.FixPath(Globals.gExePath & "\Data\Z-Wave"))
            ' The trailing separator stops a sibling folder whose name merely starts with the same
            ' text, such as Z-Wave2, from passing the prefix test.
            Dim baseDir As String = folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' Relative names are resolved against the folder, so "..\x.zwave" becomes Data\x.zwave
            ' and fails. A rooted name replaces the folder in Path.Combine and passes only if it
            ' points inside the folder.
            Dim full As String = Path.GetFullPath(Path.Combine(folder, fileName.Trim()))
            Return full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Names that GetFullPath rejects, for example those with invalid path characters,
            ' count as outside the folder.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up interface settings by the ID trimmed and upper-cased, so " zw1 " and "ZW1" find the
    ''' same entry. Any failure, including a null ID or an entry of another type, gives Nothing.
    ''' </summary>
    Public Function GetInterfaceFromId(ByVal interfaceId As String) As Interface_INI_Data
        Dim interfaceTarget As Interface_INI_Data = Nothing
        Try
            interfaceTarget = DirectCast(HSPI.gInterfaceSettings(interfaceId.Trim().ToUpper()), Interface_INI_Data)
        Catch ex As Exception
            interfaceTarget = Nothing
        End Try
        Return interfaceTarget
    End Function


End Module
End Namespace
