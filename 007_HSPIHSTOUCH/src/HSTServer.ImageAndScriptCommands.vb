Imports System.IO
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports System.Drawing

Partial Class HSTServer


#Region "OtherCommands"


    ''' <summary>
    ''' Replies "id|FILE" plus base64 image bytes, or "id|NOTHING". Parms are "|"-separated: image
    ''' path or URL, width, height and a flag. Web URLs go through image_cache, which is shared
    ''' between requests so that clients asking for the same URL close together can reuse one
    ''' download; local paths are read from under the html folder.
    ''' </summary>
    Protected Sub OtherCommand_GetImage(ByVal Command_Args As Command_Data)

        Dim tick As Integer
        Dim mybytes As Byte() = Nothing
        Dim fileExists As Boolean = False

        Dim ip As String

        Dim sw As New Diagnostics.Stopwatch

        ' The client IP is the image_cache key, so each client holds at most one entry at a time.
        ip = Command_Args.sender.RemoteIPAddress.ToString

        Try
            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            Dim file As String = ""
            Try
                file = Command_Args.dataArray(0).Trim
                ' "|" separates the parms, so a path holding "|" arrives as "&7C" and is turned
                ' back here, e.g. "a&7Cb.png" becomes "a|b.png".
                file = file.Replace("&7C", "|")
            Catch ex As Exception

            End Try
            Try
                fileExists = CBool(Command_Args.dataArray(3).Trim)
            Catch ex As Exception

            End Try
            If file <> "" Then ' fix all known variants of images on clients 
                ' Width and height stay 0 when missing or not numeric, and 0 in either one turns
                ' scaling off.
                Dim width As Integer = 0
                Dim height As Integer = 0
                Try
                    width = CInt(Command_Args.dataArray(1))
                Catch ex As Exception

                End Try
                Try
                    height = CInt(Command_Args.dataArray(2))
                Catch ex As Exception

                End Try

                Dim fileName As String = ""
                ' Only these two scheme prefixes, in any case, take the download path; every other
                ' value is treated as a path under html.
                If file.ToLower.StartsWith("http:") OrElse file.ToLower.StartsWith("https:") Then
                    Dim bytes As Object = Nothing
                    Dim base64Data As String = ""

                    ' When this client already has an entry, the reuse scan is skipped and the
                    ' download below replaces that entry.
                    If image_cache.Contains(ip) Then
                        WriteDebug("Time to get a new image for " & Command_Args.sender.Name)
                    Else

                        'first check if we have this file
wait:
                        ' Looks through every client's entry for one with the same URL.
                        Dim en As IDictionaryEnumerator = image_cache.GetEnumerator
                        While en.MoveNext
                            Dim de As DictionaryEntry
                            de = en.Current

                            Dim item As image_item = de.Value
                            If item.url = file Then
                                'is the timer close?
                                Dim diff As System.TimeSpan = Now - item.timer
                                ' Age counts from when the entry was created, before its download
                                ' began. An entry over 200 ms old is removed and this request
                                ' downloads the URL itself; the loop ends right after the removal
                                ' because the table has changed under the enumerator.
                                If diff.TotalMilliseconds > 200 Then
                                    'too old
                                    image_cache.Remove(de.Key)
                                    Exit While
                                Else
                                    WriteDebug("Returning cached image for " & Command_Args.sender.Name)
                                    base64Data = item.image_hex_data
                                    ' Nothing data means another request's download is still
                                    ' running. Each wait is 50 ms and the scan restarts with a
                                    ' fresh enumerator; after 30 waits, about 1.5 s, the client
                                    ' gets NOTHING.
                                    If base64Data Is Nothing Then
                                        'wait for it, but only so long
                                        Thread.Sleep(50)
                                        tick += 1
                                        If tick >= 30 Then
                                            WriteDebug("Cancelling image retrieval for " & Command_Args.sender.Name & "due to cached image not downloaded (timeout)")
                                            GoTo norm
                                        End If
                                        GoTo wait
                                    Else
                                        GoTo create
                                    End If
                                End If
                            End If
                        End While


                    End If

                    ' The entry goes in with Nothing data before the download starts, so other
                    ' requests for the same URL find it and wait in the scan above rather than
                    ' download again.
                    Dim entry As New image_item
                    'create an entry before we do anything in case another request comes before we fill this out
                    Try
                        entry.ip = ip
                        entry.url = file
                        entry.timer = Now
                        entry.image_hex_data = Nothing


                        If image_cache.Contains(entry.ip) Then
                            image_cache.Remove(entry.ip)
                        End If

                        Try
                            ' A failed Add is ignored and the download still goes ahead.
                            image_cache.Add(entry.ip, entry)
                        Catch ex As Exception

                        End Try


                        sw.Reset()
                        sw.Start()
                        WriteDebug("Downloading file for " & Command_Args.sender.Name & " File: " & file)
                        Dim wc As New MyWebDownloadFile
                        wc.DownloadData(file)
                        ' Polls busy every 1 ms; after 10 s the download is cancelled, the entry
                        ' removed and NOTHING sent.
                        While True
                            If wc.busy = False Then
                                bytes = wc.data
                                WriteDebug("Download complete.")
                                Exit While
                            End If
                            Threading.Thread.Sleep(1)
                            If sw.ElapsedMilliseconds > 10000 Then
                                'timed out
                                WriteDebug("Downloading image file for " & Command_Args.sender.Name & " File: " & file & " aborted, taking too much time.")
                                wc.Cancel()
                                Try
                                    image_cache.Remove(entry.ip)
                                Catch ex As Exception

                                End Try
                                GoTo norm
                            End If
                        End While

                    Catch ex As Exception

                    End Try

                    ' No bytes means the download ended empty or failed; the placeholder entry is
                    ' removed so waiting requests stop finding it.
                    If bytes IsNot Nothing Then GoTo have_data
                    'empty the entry
                    Try
                        image_cache.Remove(entry.ip)
                    Catch ex As Exception

                    End Try
norm:
                    Command_Args.sRet = "NOTHING"
                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
                    Exit Sub
have_data:

                    Try
                        Dim ms As New MemoryStream(bytes, 0, bytes.Length)
                        Dim img = Drawing.Image.FromStream(ms, True)

                        Dim imageWidth As Integer = img.Width
                        Dim imageHeight As Integer = img.Height



                        ' Scales only when both width and height are given and the image is larger
                        ' in either direction. The Bitmap is stretched to exactly width by height,
                        ' so a 400x300 image asked for at 100x100 comes out 100x100 with its
                        ' aspect ratio changed.
                        If width <> 0 And height <> 0 And (imageWidth > width Or imageHeight > height) Then
                            'only scale the image if both width and height are non-zero

                            ' scale image here
                            Dim b As Bitmap = New Bitmap(img, width, height)

                            Dim xms As New MemoryStream
                            Dim ext As String = ""
                            Try
                                ext = System.IO.Path.GetExtension(file).ToLower
                            Catch ex As Exception

                            End Try

                            ' Output format follows the URL's extension: ".jpg" or ".cgi" gives
                            ' JPEG, ".png", ".gif" and ".bmp" their own formats, and anything
                            ' else, including no extension or a failed lookup, PNG.
                            If ext.Contains(".jpg") Or ext.Contains(".cgi") Then
                                b.Save(xms, System.Drawing.Imaging.ImageFormat.Jpeg)
                                bytes = xms.ToArray
                            ElseIf ext = ".png" Then
                                b.Save(xms, System.Drawing.Imaging.ImageFormat.Png)
                                bytes = xms.ToArray
                            ElseIf ext = ".gif" Then
                                b.Save(xms, System.Drawing.Imaging.ImageFormat.Gif)
                                bytes = xms.ToArray
                            ElseIf ext = ".bmp" Then
                                b.Save(xms, System.Drawing.Imaging.ImageFormat.Bmp)
                                bytes = xms.ToArray
                            Else
                                b.Save(xms, System.Drawing.Imaging.ImageFormat.Png)
                                bytes = xms.ToArray
                            End If


                            b.Dispose()
                            xms.Dispose()

                        End If

                        img.Dispose()
                        ms.Close()

                        ' An image that was not scaled is encoded from the downloaded bytes
                        ' unchanged.
                        base64Data = Convert.ToBase64String(bytes)

                        'update the entry with the file
                        Try
                            ' A missing entry throws here and the error is ignored; the image is
                            ' still sent.
                            image_cache(entry.ip).image_hex_data = base64Data
                        Catch ex As Exception

                        End Try

                        WriteDebug("Sending image, new size for " & Command_Args.sender.Name & " Size: " & base64Data.Length.ToString)
                    Catch ex As Exception
                        'Something went wrong with the image conversion, just send nothing
                        Try
                            image_cache.Remove(entry.ip)
                        Catch ex2 As Exception

                        End Try
                        ' Data that can't be decoded as an image clears the entry and ends in
                        ' NOTHING through the check below.
                        base64Data = ""
                    End Try

create:
                    ' Reached both from a fresh download and, by jump, from a cached entry found
                    ' in the scan.
                    If base64Data <> "" Then 'we found a valid file to send
                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & base64Data & vbStx)
                    Else
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
                    End If


                Else
                    ' The root and separators depend on Linux, and htmlRoot is the folder every
                    ' resolved path must stay inside.
                    Dim htmlRoot As String = Util.gEXEPath & If(Linux, "/html", "\html")
                    If Linux Then
                        ' A path starting with the separator is appended to html, one already
                        ' starting with the html path (in any case) is kept as is, and anything
                        ' else is joined under html, e.g. "images/a.png" on Windows becomes
                        ' gEXEPath & "\html\images/a.png".
                        If file.StartsWith("/") Then
                            fileName = Util.gEXEPath & "/html" & file
                        Else
                            Dim tempio As String = Util.gEXEPath & "/html/"
                            If file.ToUpper.StartsWith(tempio.Trim.ToUpper) Then
                                fileName = file
                            Else
                                fileName = Util.gEXEPath & "/html/" & file
                            End If
                        End If
                    Else
                        If file.StartsWith("\") Then
                            fileName = Util.gEXEPath & "\html" & file
                        Else
                            'even to test for it we need to be internal html
                            Dim tempio As String = Util.gEXEPath & "\html\"
                            If file.ToUpper.StartsWith(tempio.Trim.ToUpper) Then
                                fileName = file
                            Else
                                fileName = Util.gEXEPath & "\html\" & file
                            End If
                        End If
                    End If

                    ' IsInsideFolder turns away paths that resolve outside html, such as ones with
                    ' ".." segments or an absolute path elsewhere; those and missing files both
                    ' get the spacer image below.
                    If IsInsideFolder(htmlRoot, fileName) AndAlso IO.File.Exists(fileName) Then

                        'get current dimensions
                        Dim imageWidth As Integer
                        Dim imageHeight As Integer
                        ' Only the size is read here, inside Using blocks, so the file handle is
                        ' released before the file is opened again for scaling.
                        Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                            Using img = Drawing.Image.FromStream(fs)
                                imageWidth = img.Width
                                imageHeight = img.Height
                            End Using
                        End Using

                        If width <> 0 And height <> 0 And (imageWidth > width Or imageHeight > height) Then
                            ' Local scaling also stretches to exactly width by height, drawn with
                            ' high-quality bicubic interpolation.
                            Using bmp As Bitmap = New Bitmap(fileName), newimg As New Bitmap(width, height)

                            ' Setup the new image.
                            Using gr As Graphics = Graphics.FromImage(newimg)
                            gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            ' Draw the bitmap on the new image, scaling as appropriate.
                            gr.DrawImage(bmp, 0, 0, width, height)
                            End Using

                            ' The scaled image goes to a uniquely named temp file beside the
                            ' source, e.g. "a.temp." plus 32 hex digits plus ".png", so two
                            ' requests for the same file don't collide; it is read back and then
                            ' deleted, and a failed delete is ignored.
                            Dim tempFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(fileName), IO.Path.GetFileNameWithoutExtension(fileName) & ".temp." & Guid.NewGuid.ToString("N") & IO.Path.GetExtension(fileName))

                            'need to save as appropriate
                            Dim ext As String = System.IO.Path.GetExtension(file).ToLower
                            If ext = ".jpg then" Then
                                newimg.Save(tempFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                            ElseIf System.IO.Path.GetExtension(file).ToLower = ".png" Then
                                newimg.Save(tempFile, System.Drawing.Imaging.ImageFormat.Png)
                            ElseIf System.IO.Path.GetExtension(file).ToLower = ".gif" Then
                                newimg.Save(tempFile, System.Drawing.Imaging.ImageFormat.Gif)
                            ElseIf System.IO.Path.GetExtension(file).ToLower = ".bmp" Then
                                newimg.Save(tempFile, System.Drawing.Imaging.ImageFormat.Bmp)
                            Else

                                newimg.Save(tempFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                            End If


                            'send the temp file
                            mybytes = My.Computer.FileSystem.ReadAllBytes(tempFile)

                            Try
                                IO.File.Delete(tempFile)
                            Catch ex As Exception

                            End Try

                            End Using
                        Else 'just send the file
                            ' Unscaled local images are sent byte for byte.
                            mybytes = My.Computer.FileSystem.ReadAllBytes(fileName)
                        End If

                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(mybytes) & vbStx)
                    Else
                        Util.hs.WriteLog("Warning", "Image file does not exist, returning blank image: " & fileName)
                        ' Reading the spacer throws if it is absent, which ends in the outer catch
                        ' and a NOTHING reply.
                        fileName = FixPath(Util.gEXEPath & "\html\images\HomeSeer\ui\5-x-5_trans_spacer.gif")
                        mybytes = My.Computer.FileSystem.ReadAllBytes(fileName)
                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(mybytes) & vbStx)
                    End If

                End If
                ' Every non-empty file name has been answered by here; only an empty or unreadable
                ' first field reaches the NOTHING reply below.
                Exit Sub
            End If


            Util.hs.WriteLog("ERROR", "sending back nothing")

            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

        Catch ex As Exception
            ' An unexpected exception still sends NOTHING, so an error still answers the client.
            Util.hs.WriteLog("HSTouch Server", "Error in GetImage: " & ex.Message)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        End Try

        Return

    End Sub
    ''' <summary>
    ''' Acknowledges the command through ReplySuccess without reading its parms.
    ''' </summary>
    Protected Sub OtherCommand_Null(ByVal Command_Args As Command_Data)

        ReplySuccess(Command_Args)


    End Sub

    ''' <summary>
    ''' True only when candidate, once resolved to a full path, lies under baseFolder. GetFullPath
    ''' collapses "." and ".." segments, so "html\..\x.txt" resolves outside and fails. The trailing
    ''' separator keeps a sibling such as "html2" from matching "html". The compare ignores case,
    ''' and any path error gives False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Try
            Dim root As String = IO.Path.GetFullPath(baseFolder)
            If Not root.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then root &= IO.Path.DirectorySeparatorChar
            Dim full As String = IO.Path.GetFullPath(candidate)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Protected Sub OtherCommand_Versions(ByVal Command_Args As Command_Data)
        'returns the current version of this program (the server) and of the host to the client.
        Dim thisVersion As String = "0.0.0.0"
        Try
            thisVersion = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        Catch ex As Exception

        End Try
        Dim sRet As String = Command_Args.id & "|" & thisVersion & "|" & hs.Version() & vbStx
        WriteDebug("Returning version: " & sRet)
        Command_Args.sender.SendData(sRet)

    End Sub

    ''' <summary>
    ''' Parms are script file, function and argument text, split by "|"; fields after the third are
    ''' ignored. Each failure replies "id|ERROR (n) ..." with n naming the step, and success replies
    ''' "id|" and the script's return value as text.
    ''' </summary>
    Protected Sub OtherCommand_RunScript(ByVal Command_Args As Command_Data)

        Dim scriptName As String
        Dim scriptFunc As String
        Dim ret As Object = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray IsNot Nothing Then
            ' Fewer than three fields, e.g. "a.vb|Main", is error (1), even though the function
            ' and argument fields may be empty.
            If UBound(Command_Args.dataArray) < 2 Then
                Util.hs.WriteLog("HSTouch Server Error", "(1) RunScript was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (1) RunScript was not provided with a complete set of parameters." & vbStx)
                Exit Sub
            End If

            ' convert null to ""
            If Command_Args.dataArray(0) Is Nothing Then Command_Args.dataArray(0) = ""
            If Command_Args.dataArray(1) Is Nothing Then Command_Args.dataArray(1) = ""
            ' An empty function name defaults to Main, which selects RunScript below when there is
            ' no argument.
            If Command_Args.dataArray(1).Trim = "" Then Command_Args.dataArray(1) = "Main"

            If Command_Args.dataArray(2) Is Nothing Then Command_Args.dataArray(2) = ""


            If Command_Args.dataArray(0).Trim = "" Then
                Util.hs.WriteLog("HSTouch Server Error", "(2) RunScript was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (2) RunScript was not provided with a complete set of parameters." & vbStx)
                Exit Sub
            End If

            ' Names starting with "&" skip the file check; all others must exist under the scripts
            ' folder, or error (4) is sent.
            If Not (Command_Args.dataArray(0).StartsWith("&")) Then
                If IO.File.Exists(Util.gEXEPath & "\scripts\" & Command_Args.dataArray(0)) = False Then
                    Util.hs.WriteLog("HSTouch Server Error", "(4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0))
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0) & vbStx)
                    Exit Sub
                End If
            End If

        Else
            Util.hs.WriteLog("HSTouch Server Error", "(3) RunScript was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|ERROR (3) RunScript was not provided with a complete set of parameters." & vbStx)
            Exit Sub
        End If

        scriptName = Command_Args.dataArray(0).Trim
        scriptFunc = Command_Args.dataArray(1).Trim

        WriteDebug("Running script: " & scriptName)

        ' No argument and Main uses RunScript; no argument and another function uses RunScriptFunc
        ' with Nothing; otherwise the argument text is passed as below. Each call's exception maps
        ' to its own error number.
        If Command_Args.dataArray(2).Trim = "" Then
            If scriptFunc.Trim.ToUpper = "MAIN" Then
                Try
                    ret = hs.RunScript(scriptName, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (1)Error executing script with hs.Run - check the HomeSeer log for more information." & vbStx)
                    Exit Sub
                End Try
            Else
                Try
                    ret = hs.RunScriptFunc(scriptName, scriptFunc, Nothing, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (2)Error executing script with hs.RunEx - check the HomeSeer log for more information." & vbStx)
                    Exit Sub
                End Try
            End If
        Else
            If scriptName.Trim.ToUpper.EndsWith(".VB") Then
                ' For ".vb" scripts, in any case, the argument is split on Chr(4) into an array,
                ' so "a" & Chr(4) & "b" passes two parameters; other scripts get the whole
                ' argument as one string.
                Dim p() As Object = Split(Command_Args.dataArray(2), ChrW(4))
                Try
                    ret = hs.RunScriptFunc(scriptName, scriptFunc, p, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (3)Error executing script with hs.RunEx - check the HomeSeer log for more information." & vbStx)
                    Exit Sub
                End Try
            Else
                Dim s As String = Command_Args.dataArray(2)

                Try
                    ret = hs.RunScriptFunc(scriptName, scriptFunc, s, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (4)Error executing script with hs.RunEx - check the HomeSeer log for more information." & vbStx)
                    Exit Sub
                End Try
            End If
        End If

        ' if no value was returned default it to 0
        If ret Is Nothing Then
            ret = 0
        End If
        ' Recorded only after the script has run, and before the reply goes out.
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        Command_Args.sender.SendData(Command_Args.id & "|" & ret.ToString & vbStx)
        WriteDebug("Done running script: " & scriptName)

    End Sub


#End Region


#Region "Thermostat"

    ''' <summary>
    ''' Sends one record per root device whose API is Thermostat, with flags taken from its
    ''' associated devices. Records are split by Chr(5) and each ends in Chr(6); the reply is "NONE"
    ''' when there are no such devices.
    ''' </summary>
    Protected Sub ThermCommand_GetAllThermostats(ByVal Command_Args As Command_Data)

        '
        ' Used to reply (in a new, extended, flexible format) the snapshot data for all the thermostat controls
        '
        Dim sAll As String = ""

        Try
            WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)

            Dim che As Classes.DeviceClass
            Dim tht As Classes.DeviceClass
            Dim DRef As Integer
            ' Sequence number written into each record: 1 for the first thermostat found, 2 for
            ' the second, and so on.
            Dim count As Integer = 1
            Dim IsCoolerOnly As Boolean
            Dim IsHeaterOnly As Boolean
            Dim IsFanType As Boolean
            Dim IsEnabled As Boolean


            Dim dv As Classes.clsDeviceEnumeration
            If gDE IsNot Nothing Then
                dv = gDE
            Else
                dv = hs.GetDeviceEnumerator
                gDE = dv
            End If
            If dv IsNot Nothing Then
                Dim dc As Classes.DeviceClass


                For Each dc In gDE.LocalCopy

                    che = dc
                    If che.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then
                        If che.DeviceType_Get(Nothing).Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then
                            'start with default sub values
                            Dim AssocDevs() As Integer = che.AssociatedDevices(Nothing)
                            ' Flags are reset for each thermostat so one root's children don't
                            ' carry over into the next record.
                            IsCoolerOnly = False
                            IsFanType = False
                            IsEnabled = False
                            IsHeaterOnly = False
                            ' Each associated device can set one flag by its thermostat type:
                            ' Setpoint with subtype 2 sets IsCoolerOnly, Mode_Set sets IsFanType,
                            ' Operating_State sets IsHeaterOnly and Setback sets IsEnabled; other
                            ' types change nothing. A Nothing list or a ref that does not resolve
                            ' throws into the catch below.
                            For Each DRef In AssocDevs

                                tht = GetDeviceByRefLocal(DRef, True)
                                Select Case tht.DeviceType_Get(Nothing).Device_Type
                                    Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setpoint
                                        If tht.DeviceType_Get(Nothing).Device_SubType = 2 Then
                                            IsCoolerOnly = True
                                        End If
                                    Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Mode_Set
                                        IsFanType = True
                                    Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Operating_State
                                        IsHeaterOnly = True
                                    Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setback
                                        IsEnabled = True
                                End Select


                            Next

                            If sAll <> "" Then sAll = sAll & ChrW(5)

                            ' Field order is ref, name, location, sequence, then "1" closed by
                            ' Chr(4), then "1", the cooler, fan and enabled flags, two fixed
                            ' "False", the heater flag and "0". Flags are written as "True" or
                            ' "False".
                            sAll = sAll & che.Ref(Nothing).ToString & ChrW(3)
                            sAll = sAll & che.Name(Nothing) & ChrW(3)
                            sAll = sAll & che.Location(Nothing) & ChrW(3)
                            sAll = sAll & count.ToString & ChrW(3)
                            count += 1
                            sAll = sAll & "1" & ChrW(4)
                            sAll = sAll & "1" & ChrW(3)
                            sAll = sAll & IsCoolerOnly.ToString & ChrW(3)
                            sAll = sAll & IsFanType.ToString & ChrW(3)
                            sAll = sAll & IsEnabled.ToString & ChrW(3)
                            sAll = sAll & "False" & ChrW(3)
                            sAll = sAll & "False" & ChrW(3)
                            sAll = sAll & IsHeaterOnly.ToString & ChrW(3)
                            sAll = sAll & "0" & ChrW(6)
                        End If
                    End If

                Next

                Command_Args.sRet = ""
            End If
            If sAll = "" Then sAll = "NONE"
            Command_Args.sRet = sAll

            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

        Catch ex As Exception
            ' The catch sends sRet as it stands, which this method has not yet set when the loop
            ' throws, so any records built so far are dropped.
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
            WriteDebug("Exception in GetAllThermostats: " & ex.Message)
        End Try

    End Sub


#End Region


End Class
