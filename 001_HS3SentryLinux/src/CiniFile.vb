Imports System.IO
Imports System.Text
Imports System.Collections.Specialized

''' <summary>
''' Reads a sectioned text file into two ordered maps and writes it back whole. Section names and
''' keys match case-insensitively through lowercase keys, and parsed results are shared across
''' instances per path.
''' </summary>
Public Class CiniFile
    ''' <summary>
    ''' Separates the key as written from its value inside each stored entry, e.g. "Port " +
    ''' separator + " 80" stored under key "port".
    ''' </summary>
    Private Const vbMt As Char = ChrW(2)

    ''' <summary>
    ''' Maps the lowercase section name to the name as written. This order is the order in which
    ''' sections are written back.
    ''' </summary>
    Private AllSections As OrderedDictionary
    ''' <summary>
    ''' Maps the lowercase section name to an ordered map of lowercase, trimmed key to stored entry.
    ''' A section only gets a map once it holds a key.
    ''' </summary>
    Private AllSectionsKeyPairs As OrderedDictionary
    Private iniFilePath As String
    Private strInI As String = ""
    ''' <summary>
    ''' Set when the file exists but could not be read, so the empty maps are not written over it.
    ''' </summary>
    Private blnReadFailed As Boolean
    ''' <summary>
    ''' All instances and all paths serialize on this shared lock. Monitor locks are reentrant, so
    ''' methods holding it can still call SaveSettings.
    ''' </summary>
    Private Shared SettingsLock As New Object
    ''' <summary>
    ''' These caches are keyed by path. A cache hit hands out the same map objects, so instances on
    ''' one path see each other's edits.
    ''' </summary>
    Private Shared INIFiles As New SortedList
    Private Shared INISections As New SortedList
    Private Shared INIFileDates As New SortedList

    ''' <summary>
    ''' Setting the path loads the file at once.
    ''' </summary>
    Public Property INIFile As String
        Set(value As String)
            ' Fix path and set inifilepath
            strInI = FixPath(value)
            ReadINI()
        End Set
        Get
            Return strInI
        End Get
    End Property

    Public Sub ReadINI()
        ' Read entire ini and organize into array and collection

        Dim strContents As String
        Dim strLine As String
        Dim arrLines() As String
        Dim arrTemp() As String
        Dim intLine As Integer
        Dim strCurSection As String = Nothing
        Dim strKey As String = Nothing
        Dim strValue As String = ""
        Dim niniReadTry As Integer

        Dim INItime As Date

        ' organize into OrderedDictionarys
        iniFilePath = strInI
        blnReadFailed = False

        ' in cache and read... if file not changed, exit (already read)
        SyncLock SettingsLock
            If INIFileDates.ContainsKey(INIFile) Then
                ' file is cached.  has file changed?
                If Not File.Exists(INIFile) Then
                    INIFileDates.Remove(INIFile)
                    INIFiles.Remove(INIFile)
                Else
                    INItime = File.GetLastWriteTime(INIFile)

                    ' A different last-write time means the file changed since it was cached, so fall
                    ' through to a fresh read.
                    If INItime <> INIFileDates(INIFile) Then
                        ' changed, read it again
                    Else
                        If INIFiles.ContainsKey(INIFile) Then
                            ' get it from cache
                            AllSectionsKeyPairs = CType(INIFiles(INIFile), OrderedDictionary)
                            AllSections = CType(INISections(INIFile), OrderedDictionary)
                            ' got all we need from it... 
                            Exit Sub
                        Else
                            ' not in cache still read
                        End If
                    End If
                End If
            Else
                ' not in cache at all
            End If
        End SyncLock

        ' init 
        AllSectionsKeyPairs = New OrderedDictionary
        ' These are reset before reading, so a missing or unreadable file leaves this instance
        ' with no settings.
        AllSections = New OrderedDictionary

        ' read it
        If File.Exists(strInI) = True Then
            Try

                SyncLock SettingsLock
                    While True
                        ' Retries every 50 ms up to 100 times, about 5 seconds, while another
                        ' process holds the file. After that the method returns without caching
                        ' anything.
                        Try
                            'notes here on file sharing http://programmersheaven.com/discussion/349282/sharing-data-between-programs?PageSize=3

                            Dim infile As New System.IO.FileStream(strInI, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim file As New System.IO.StreamReader(infile)
                            strContents = file.ReadToEnd()
                            file.Close()
                            infile.Close()
                            Exit While
                        Catch ex As Exception
                            System.Threading.Thread.Sleep(50)
                            niniReadTry += 1
                            If niniReadTry >= 100 Then
                                blnReadFailed = True
                                Exit Sub
                            End If
                        End Try
                    End While
                    If Not strContents = "" Then
                        ' Splits on CR and LF separately, so a CRLF ending yields an extra empty
                        ' line. Empty lines match no branch and are skipped.
                        arrLines = strContents.Split(vbCrLf.ToCharArray())
                        For intLine = 0 To arrLines.Count - 1
                            strLine = arrLines(intLine)
                            ' Until the first header strCurSection is Nothing, which compares
                            ' equal to "", so key lines before any section are ignored.
                            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                                ' new section
                                strCurSection = strLine.Substring(1, strLine.IndexOf("]") - 1).Trim()
                                If Not AllSections.Contains(strCurSection.ToLower) Then
                                    AllSections.Add(strCurSection.ToLower, strCurSection)
                                End If
                            ElseIf strLine.StartsWith(";") Or strLine.StartsWith("'") Or strLine.StartsWith("#") Then
                                ' comment, do nothing.  this will kill comments, %tokens%, other special non setting not in [] lines

                            ElseIf strCurSection <> "" Then
                                Dim pos As Integer = strLine.IndexOf("=")
                                ' pos > 0 requires a non-empty key, so "=x" and lines without "="
                                ' are dropped.
                                If pos > 0 Then
                                    ' add to section dictionary
                                    Dim myOrderedDictionary As OrderedDictionary
                                    If AllSectionsKeyPairs.Contains(strCurSection.ToLower) Then
                                        myOrderedDictionary = CType(AllSectionsKeyPairs(strCurSection.ToLower), OrderedDictionary)
                                    Else
                                        ' first one add new dictionary
                                        myOrderedDictionary = New OrderedDictionary
                                        Try
                                            AllSectionsKeyPairs.Add(strCurSection.ToLower, myOrderedDictionary)
                                        Catch ex As Exception
                                            ' must already be there?
                                        End Try
                                    End If
                                    ' A later duplicate key throws here and is ignored, so the
                                    ' first occurrence wins. The entry keeps the key as written
                                    ' and everything after the first "=", untrimmed.
                                    Try
                                        ' add value 
                                        myOrderedDictionary.Add(strLine.Substring(0, pos).ToLower().Trim, strLine.Substring(0, pos) & vbMt & strLine.Substring(pos + 1))
                                    Catch ex As Exception
                                        ' shouldn't happen, setting already there?
                                        'No longer care, we lose a few comments, but reading should still work.
                                    End Try
                                Else
                                    ' no = left in line? impossible? only lines with = should get here? should maybe log it?
                                End If
                            End If
                        Next
                    End If
                    ' add to collection of ini files
                    If INIFiles.ContainsKey(INIFile) Then
                        ' Remove then add replaces the cache entry; Add alone would throw on an
                        ' existing key.
                        Try
                            INIFiles.Remove(INIFile)
                        Catch ex As Exception

                        End Try
                    End If
                    If INISections.ContainsKey(INIFile) Then
                        Try
                            INISections.Remove(INIFile)
                        Catch ex As Exception

                        End Try
                    End If
                    ' If adding fails, both caches are reset to empty rather than left
                    ' half-filled.
                    Try
                        INIFiles.Add(INIFile, AllSectionsKeyPairs)
                        INISections.Add(INIFile, AllSections)
                    Catch ex As Exception
                        ' shouldn't happen. reset inifiles and try again?
                        ' just not cache it?  do nothing for now.
                        INIFiles = New SortedList
                        INISections = New SortedList
                    End Try
                    ' add date
                    Try
                        ' Taken after the read, still under the lock; the next ReadINI compares
                        ' against this time.
                        Dim myINITime As Date = File.GetLastWriteTime(INIFile)
                        If INIFileDates.ContainsKey(INIFile) Then
                            ' remove and re add to update date
                            Try
                                INIFileDates.Remove(INIFile)
                            Catch ex As Exception
                                ' just ignore? starting to over engineer
                                ' end with reset...
                                INIFileDates = New SortedList
                            End Try
                        End If
                        INIFileDates.Add(INIFile, myINITime)
                    Catch ex As Exception
                        ' just ignore? starting to over engineer
                    End Try
                End SyncLock
            Catch ex As Exception
                ' just ignore? starting to over engineer
            End Try
        Else
            ' default?
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed value, or "" when the section or key is missing. The section name is
    ''' lowercased but not trimmed; the key is lowercased and trimmed.
    ''' </summary>
    Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
        Dim myOrderedDictionary As OrderedDictionary
        Dim foundsetting As String
        Dim myparts() As String
        Dim myreturn As String = ""

        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    myOrderedDictionary = AllSectionsKeyPairs(sectionName.ToLower)

                    Try
                        ' OrderedDictionary returns Nothing for a missing key, which lands in the
                        ' empty branch.
                        foundsetting = myOrderedDictionary.Item(settingName.ToLower.Trim)
                        If Not foundsetting Is Nothing Then
                            myparts = foundsetting.Split(vbMt)
                            If Not myparts Is Nothing Then
                                myreturn = myparts(1).Trim
                                ' TrimStart and TrimEnd remove every leading and trailing quote,
                                ' so ""a"" becomes a and a lone " becomes "".
                                If myreturn.StartsWith(Chr(34)) And myreturn.EndsWith(Chr(34)) Then
                                    ' strip first and last double quotes.  if they exist 
                                    ' note Trim($34) didn't work
                                    myreturn = myreturn.TrimStart(Chr(34))
                                    myreturn = myreturn.TrimEnd(Chr(34))
                                End If
                                Return myreturn
                            End If
                        Else
                            ' no value here?
                        End If
                    Catch ex As Exception
                        'not in here
                    End Try
                End If
            Catch ex As Exception
                ' error
            End Try
        End SyncLock
        ' not found or error
        Return ""
    End Function

    ''' <summary>
    ''' Each entry comes back as "name=value" with both parts as written, untrimmed, in file order.
    ''' An unknown section gives an empty array.
    ''' </summary>
    Public Function GetSection(ByVal sectionName As String) As String()
        ' returns all entries in a given section.

        Dim tmpreturn As New ArrayList
        Dim aValues As System.Collections.DictionaryEntry
        Dim myOrderedDictionary As OrderedDictionary
        Dim myvalue As String
        Dim myparts() As String

        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    myOrderedDictionary = AllSectionsKeyPairs(sectionName.ToLower)

                    Try
                        For Each aValues In myOrderedDictionary
                            myvalue = CType(aValues.Value, String)
                            If Not myvalue Is Nothing Then
                                myparts = myvalue.Split(vbMt)
                                tmpreturn.Add(myparts(0) & "=" & myparts(1))
                            End If
                        Next
                    Catch ex As Exception
                        'not in here
                    End Try
                End If
            Catch ex As Exception
                ' error
            End Try
        End SyncLock
        Return tmpreturn.ToArray(GetType(String))

    End Function

    ''' <summary>
    ''' An empty or Nothing value removes an existing setting, and a new setting with an empty value
    ''' is not added. The file is rewritten even when nothing changed.
    ''' </summary>
    Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
        ' add to dictionary, and write update entire ini file
        Dim myOrderedDictionary As OrderedDictionary
        Dim foundsetting As String

        Try
            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    myOrderedDictionary = CType(AllSectionsKeyPairs(sectionName.ToLower), OrderedDictionary)
                Else
                    ' first one add new dictionary
                    myOrderedDictionary = New OrderedDictionary
                End If
                ' The lookup and the writes below use the lowercased, trimmed name.
                foundsetting = CType(myOrderedDictionary(settingName.ToLower.Trim), String)
                If Not foundsetting Is Nothing Then
                    If settingValue = "" Then
                        myOrderedDictionary.Remove(settingName.ToLower.Trim)
                    Else
                        ' value exists, update it
                        myOrderedDictionary(settingName.ToLower.Trim) = settingName & vbMt & settingValue
                    End If
                Else
                    ' add new one
                    If Not settingValue = "" Then
                        ' settingName as passed becomes the key text written to the file.
                        foundsetting = settingName & vbMt & settingValue
                        myOrderedDictionary.Add(settingName.ToLower.Trim, foundsetting)
                        ' need to add to section lists too?
                        If Not AllSections.Contains(sectionName.ToLower.Trim) Then
                            ' new section
                            AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                            ' A section must be in both maps to be written, because SaveSettings
                            ' walks AllSections and looks up keys in AllSectionsKeyPairs.
                            AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, myOrderedDictionary)
                        Else
                            If Not AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
                                AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, myOrderedDictionary)
                            End If
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            'not in here
        End Try
        ' Rewrites the whole file from memory, so comment lines, blank lines and duplicate keys
        ' dropped at read time are lost.
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Adds the setting with an empty value when it is missing; an existing setting is left as it
    ''' is, and the file is rewritten.
    ''' </summary>
    Public Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
        ' to make a setting without a value
        Dim myOrderedDictionary As OrderedDictionary
        Try
            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
                    myOrderedDictionary = CType(AllSectionsKeyPairs(sectionName.ToLower.Trim), OrderedDictionary)
                Else
                    myOrderedDictionary = New OrderedDictionary
                    AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, myOrderedDictionary)
                End If
                If Not AllSections.Contains(sectionName.ToLower.Trim) Then
                    AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                End If
                If Not myOrderedDictionary.Contains(settingName.ToLower.Trim) Then
                    myOrderedDictionary.Add(settingName.ToLower.Trim, settingName & vbMt)
                End If
            End SyncLock
        Catch ex As Exception
            'not in here
        End Try
        SaveSettings()
    End Sub

    Public Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)

        Dim myOrderedDictionary As OrderedDictionary

        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    myOrderedDictionary = CType(AllSectionsKeyPairs(sectionName.ToLower), OrderedDictionary)

                    If myOrderedDictionary.Contains(settingName.Trim.ToLower) Then
                        myOrderedDictionary.Remove(settingName.Trim.ToLower)
                        ' Saves only when a key was removed. SaveSettings takes the same lock
                        ' again, which is allowed.
                        SaveSettings()
                    End If
                End If
            Catch ex As Exception
                ' error
            End Try
        End SyncLock
    End Sub

    Public Sub ClearSection(ByRef sectionName As String)
        Try
            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    ' Removing the name from AllSections as well is what drops the [section]
                    ' header from the written file.
                    AllSectionsKeyPairs.Remove(sectionName.ToLower)
                    If AllSections.Contains(sectionName.ToLower) Then
                        AllSections.Remove(sectionName.ToLower)
                    End If
                End If
            End SyncLock

            SaveSettings()
        Catch
        End Try
    End Sub

    Private Sub SaveSettings()
        Dim myLine As String = ""
        Dim myValue As String = ""
        Dim foundSetting As String = ""
        Dim newini As New StringBuilder

        Dim myparts() As String
        Dim intRetryWrite As Integer
        If blnReadFailed Then Return
        Try

            SyncLock SettingsLock
                ' make allini and write to disk
                Dim aSections As System.Collections.DictionaryEntry
                Dim aSectionKeys As System.Collections.DictionaryEntry

                ' Sections are written in file order, then new sections in the order added. A
                ' section with no keys is written as a bare header.
                For Each aSections In AllSections
                    ' add section in brackets
                    myLine = CType(aSections.Value, String)
                    newini.Append("[" & myLine & "]" & vbCrLf)

                    myLine = myLine.ToLower()

                    If AllSectionsKeyPairs.Contains(myLine) Then

                        Dim myOrderedDictionary As OrderedDictionary = CType(AllSectionsKeyPairs(myLine), OrderedDictionary)

                        ' now all the keys if in this section
                        For Each aSectionKeys In myOrderedDictionary
                            foundSetting = CType(aSectionKeys.Value, String)

                            ' get setting
                            If Not foundSetting Is Nothing Then
                                ' add to new ini
                                If Not foundSetting = "" Then
                                    ' Empty entries are skipped and never written.
                                    myparts = foundSetting.Split(vbMt)
                                    newini.Append(myparts(0) & "=" & myparts(1) & vbCrLf)
                                End If
                            End If
                        Next
                    End If
                Next
                ' write
                While True
                    Try
                        ' Uses the same 100 retries at 50 ms as reading. If all fail, the write is
                        ' dropped without notice.
                        File.WriteAllText(strInI, newini.ToString)
                    Catch ex As Exception
                        System.Threading.Thread.Sleep(50)
                        intRetryWrite += 1
                        If intRetryWrite >= 100 Then
                            Exit While
                        End If
                        Continue While
                    End Try
                    Exit While
                End While
                ' add date
                Try
                    ' Recording the new write time makes the next ReadINI on this path reuse the
                    ' in-memory maps instead of re-reading the file just written.
                    Dim myINITime As Date = File.GetLastWriteTime(INIFile)
                    If INIFileDates.ContainsKey(INIFile) Then
                        ' remove and re add to update date
                        Try
                            INIFileDates.Remove(INIFile)
                        Catch ex As Exception
                            INIFileDates = New SortedList
                        End Try
                    End If
                    INIFileDates.Add(INIFile, myINITime)
                Catch ex As Exception
                    ' just ignore? starting to over engineer
                End Try

            End SyncLock
        Catch ex As Exception
            Return
        End Try
    End Sub
End Class
