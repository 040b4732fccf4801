' Rebuilds a Z-Wave interface's network from a saved node file, and answers per-node questions
' about listening, beaming and routing, all through the shared controller fields (CTRL_*) and the
' LocalRoot node table. A restore takes one of two routes. For other libraries, an NVM image is
' built by CreateNVMBinFile and written by WriteNVMBinFileToChip. For libraries whose version
' contains 6.01 or 4.05, the interface is erased and then given the home ID and each node record,
' by direct memory writes, by a patched template image sent through NVRAM backup/restore, or by
' StoreNodeInfo calls. Each controller request is a FUNC_ID_* call whose key then goes to
' WaitForFinish, and replies are read from Response by that key. The listening test feeds
' Is_Battery_or_Non_Listener, which adds network-level overrides on top of it.
Imports System.IO
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports HSPI_ZWave.BackupRestoreNodes
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Text

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    '**********************************************************************************************************
    Friend Function RestoreNodeInfoFromFile(ByVal fname As String, ByRef Res As ControllerFunction) As Boolean
        ' Res carries both the progress log in Status and the failure text, so without it the
        ' restore is refused at once and nothing is touched.
        If Res Is Nothing Then Return False

        ' LowMem selects the template-image route below; it is set only when the serial API
        ' version is 6 or 8.
        Dim LowMem As Boolean
        Dim OutBytes() As Byte
        ' Only filled on 7.x firmware; it keeps the region read before the rewrite so that it can
        ' be applied again afterwards.
        Dim ZRegion As ZW_REGION

        ' Libraries whose version string contains 6.01 or 4.05 skip this block and take the
        ' erase-and-write route below; every other library takes the image route inside the Else
        ' and returns from it.
        If CTRL_ZWLibrary.Contains("6.01") Or CTRL_ZWLibrary.Contains("4.05") Then
        Else
            If CTRL_FWVersion.StartsWith("7.") Then
                ' The region is read before the image write replaces the interface contents; the
                ' saved value is set again only after a successful write.
                Dim FuncId As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_RFRegionGet(False)

                WaitForFinish(FuncId, "RFGetRegion", True, False)
                Dim Response_Object As Response_Frame_Object = Response.Item(FuncId)
                ZRegion = CType(Response_Object.StatusReturn.RF_REGION_GET_Return, ZW_REGION)
                Res.Status.Add("Interface region: " & ZRegion.ToString)
            End If

            ' out.bin is where the generated image is looked for. Any old copy is deleted first so
            ' that the size test below cannot pick up a stale file; a failed delete is ignored.
            Dim outFile As String = FixPath(Environment.CurrentDirectory & "\Data\Z-Wave\out.bin")

            If File.Exists(outFile) Then
                Try
                    File.Delete(outFile)
                Catch ex As Exception
                End Try
            End If

            ' A leading "z-wave " label is removed before the version is converted. For example
            ' "Z-Wave 6.81.03" gives Substring(6) = " 6.81.03", which trims to "6.81.03".
            Dim fixedProto As String = CTRL_ZWLibrary
            If fixedProto.ToLower.Trim.StartsWith("z-wave ") Then
                fixedProto = fixedProto.Trim.Substring(6).Trim
            End If

            Dim targetVersion As String = GenerateSdkVersionFromProtocolVersion(fixedProto)
            Console.WriteLine("Target SDK: " & targetVersion)

            ' An empty SDK string from GenerateSdkVersionFromProtocolVersion marks an interface
            ' too old for this route; nothing has been changed on the interface at this point.
            If targetVersion.Trim = "" Then
                Res.Status.Add("The destination interface is not supported for a restore since it is too old.")
                Return False
            End If

            Res.Status.Add("Restoring nodes...")
            ' CreateNVMBinFile signals failure by returning the text "error"; it gets the node
            ' file name, the target SDK and the library type as an integer.
            If CreateNVMBinFile(fname, targetVersion, CInt(m_LibType), Res) = "error" Then
                Return False
            End If

            ' A file of 10000 bytes or less is not written to the chip: its bytes are decoded as
            ' text and reported as the error returned. If out.bin does not exist at all, only the
            ' final status line is added.
            If File.Exists(outFile) AndAlso New FileInfo(outFile).Length > 10000 Then
                If WriteNVMBinFileToChip(outFile, Me, Res) = True Then
                    Res.Status.Add("Initialization complete and nodes restored.")
                    If CTRL_FWVersion.StartsWith("7.") Then
                        Thread.Sleep(2000)
                        ' The region is set again after a 2 second pause, except when it reads
                        ' 255, and a soft reset follows the change.
                        If ZRegion <> 255 Then
                            Res.Status.Add("Restoring Region to " & ZRegion.ToString)
                            Dim FuncId As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_RFRegionSet(ZRegion, False)
                            WaitForFinish(FuncId, "RFSetRegion", True, False)
                            FUNC_ID_SERIAL_API_SOFT_RESET()

                        End If

                    End If
                End If
            Else
                If File.Exists(outFile) Then
                    Dim data As Byte() = File.ReadAllBytes(outFile)
                    Dim txt As String = System.Text.Encoding.Default.GetString(data)
                    Res.Status.Add("Error restoring nodes, server returned: " & txt)
                End If

                Res.Status.Add("Initialization complete, no nodes were restored due to an error.")
            End If

            ' This route returns True whether or not nodes were restored; the outcome appears only
            ' in the Status lines.
            Return True
        End If

        Dim OutBuffer(9) As Byte
        Dim ResObject As Response_Frame_Object = Nothing
        Dim FuncKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys


        ' Refused before the file is read or the interface erased.
        If CTRL_MFG = 22 Then
            Res.Status.Add("Restore on UZB not supported.")
            Res.Result = False
            Return False
        End If

        ' Serial API versions 6 and 8 use the template route; 7 and anything above 8 are refused;
        ' versions below 6 go on with direct writes.
        If CTRL_SerialAPIVersion >= 6 Then
            If CTRL_SerialAPIVersion = 6 Or CTRL_SerialAPIVersion = 8 Then
                Res.Status.Add("Restoring to interface with version " & CTRL_SerialAPIVersion.ToString & " API")
                LowMem = True
            Else
                Res.Status.Add("Unsupported API version detected, cannot restore nodes, version is " & CTRL_SerialAPIVersion.ToString & ". Contact Contoso support.")
                Res.Result = False
                Return False
            End If


        End If

        Util.LogInfo(gFriendlyName & ": Restoring node information from the file " & fname & ". Please wait...", Nothing, "")
        Res.Status.Add("Restoring node information from the file " & fname & ". Please wait...")
        Dim sInFile As String
        Dim LowMemBuffer() As Byte
        ' Only a controller that passes the brand check, or one flagged as an installer, may be
        ' restored.
        If IsHomeSeerBrandedController() = True Or CTRL_IsInstaller = True Then
            'OK
        Else
            Res.ErrorString = "Controller is not supported for restore."
            Res.Result = False
            Return False
        End If

        Try
            sInFile = My.Computer.FileSystem.ReadAllText(fname)
        Catch ex As Exception
            Res.ErrorString = "File error: " & ex.Message
            Res.Result = False
            Return False
        End Try

        If LowMem = True Then
            Try
                ' The template image is patched with the home ID and node records and then written
                ' back whole. It is loaded before the erase, so an unreadable file stops the
                ' restore while the interface is still intact.
                LowMemBuffer = IO.File.ReadAllBytes(FixPath(gExePath & "\Data\Z-Wave\nvr681.bin"))
            Catch ex As Exception
                Res.ErrorString = "File error: " & ex.Message
                Res.Result = False
                Return False
            End Try
        End If

        ' Carriage returns are removed so that CRLF and LF files split on LF the same way.
        sInFile = sInFile.Replace(vbCr, "")

        Dim sl() As String = Split(sInFile, vbLf)
        If sl Is Nothing Then
            Res.ErrorString = "Error, the node information file appears empty."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        If sl.Length < 2 Then
            Res.ErrorString = "Error, the node information file is incomplete."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        Try
            For i As Integer = 0 To sl.Length - 1
                If sl(i) Is Nothing Then
                    Continue For
                End If

                ' Tabs are removed anywhere in the line. A line holding ' or ; is passed through
                ' MidString with each of those characters and then trimmed, so remarks are cut
                ' off; lines without them are not trimmed.
                sl(i) = Replace(sl(i), vbTab, "")

                If sl(i) Is Nothing Then
                    Continue For
                End If

                If String.IsNullOrEmpty(sl(i)) = False Then
                    If sl(i).Contains("'") Or sl(i).Contains(";") Then
                        sl(i) = MidString(sl(i), 1, "'")
                        sl(i) = MidString(sl(i), 1, ";")
                        sl(i) = sl(i).Trim()
                    End If


                End If
            Next
        Catch ex As Exception
            Res.ErrorString = "Line error: " & ex.Message
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End Try

        ' Empty lines, including lines that held only a remark, are dropped. Index 0 is then the
        ' home ID line, index 1 the controller node ID, and index 2 onward the node records.
        Dim sl2 As New List(Of String)
        sl2.AddRange(sl)
        Dim RemLine As Integer = 0
        For Each s As String In sl2.ToArray
            If String.IsNullOrEmpty(s) Then
                sl2.RemoveAt(RemLine)
                If RemLine >= sl2.Count - 1 Then
                    Exit For
                End If
            Else
                RemLine += 1
            End If
        Next

        sl = sl2.ToArray

        ' Checked again after blank removal, since a file of remark lines alone passes the first
        ' length test.
        If sl.Length < 2 Then
            Res.ErrorString = "Error reading controller information from file - the file does not appear to be valid."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        Dim NodeInfoAry(3) As Byte
        Dim HomeNodeID As Byte

        ' Two hex digits make each home ID byte. For example, "C0FFEE01" gives C0, FF, EE, 01. A
        ' first line shorter than 8 characters throws here, before the erase.
        Try
            NodeInfoAry(0) = HexToByte(sl(0).Substring(0, 2))
            NodeInfoAry(1) = HexToByte(sl(0).Substring(2, 2))
            NodeInfoAry(2) = HexToByte(sl(0).Substring(4, 2))
            NodeInfoAry(3) = HexToByte(sl(0).Substring(6, 2))

            ' The controller node ID is read as decimal text. Only the older-chip route uses it,
            ' through StoreHomeID.
            HomeNodeID = Convert.ToByte(sl(1))
        Catch ex As Exception
            Res.ErrorString = "Error reading controller information from file - the file does not appear to be valid."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End Try

        ' From here on the interface is erased, so any failure below leaves it without its
        ' previous network.
        Util.LogWarning(gFriendlyName & ": Erasing the interface...", Nothing, "")

        Res.Status.Add("Erasing the interface...")
        If EraseController(False, True, False, Res) = False Then
            Res.ErrorString = "Error sending ERASE CONTROLLER command to the interface."
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        Util.LogInfo(gFriendlyName & ": Erase complete - sending the network ID to the interface.", Nothing, "")
        Res.Status.Add("Erase complete - sending network ID to the controller...")
        ' Fixed pauses here and below give the interface time to finish the erase, the resets and
        ' reinitialisation; no status is polled between them.
        Util.DoWait(5000)


        ResObject = Nothing
        Dim Line As Integer
        Dim cnt As Byte
        Dim RestoredCount As Byte

        ' The home ID is written to one of three places: template bytes 8 to 11 on the LowMem
        ' route, a memory address picked by manufacturer and firmware on newer chips, or
        ' StoreHomeID on older chips.
        If CTRL_ChipType = ChipTypes.NEW_ZWAVE Then
            If LowMem Then
                ' ensure controller home id matches the NVM
                LowMemBuffer(8) = NodeInfoAry(0)
                LowMemBuffer(9) = NodeInfoAry(1)
                LowMemBuffer(10) = NodeInfoAry(2)
                LowMemBuffer(11) = NodeInfoAry(3)
            Else
                'restore the home id
                MemID += 1
                Dim memAddr As Integer
                If CTRL_ChipType = ChipTypes.NEW_ZWAVE Then
                    If CTRL_MFG = 30 Or CTRL_MFG = 0 Then
                        memAddr = &H9FC8
                    End If

                    If CTRL_MFG = 22 Then
                        If CTRL_FWVersion = "5.2" Then
                            memAddr = &H9DC1
                        ElseIf CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
                            memAddr = &H9808
                        End If

                    End If
                Else
                    memAddr = &H1908
                End If

                ' MemID is incremented before each FUNC_ID_MEMORY_PUT_BUFFER call in this method.
                FuncKey = FUNC_ID_MEMORY_PUT_BUFFER(memAddr, NodeInfoAry, False)
                If WaitForFinish(FuncKey, "Put Buffer", False, False) = False Then
                    Res.ErrorString = "Error saving Node information To Interface."
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End If

            End If

        Else
            'old 100x chip
            FuncKey = FUNC_ID_ZW_StoreHomeID(NodeInfoAry, HomeNodeID)
            ' Older chips take the home ID and the controller node ID together in one StoreHomeID
            ' call.
            If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile", False, False) = False Then
                Res.ErrorString = "Error sending controller HomeID And Node information To Interface."
                Res.Status.Add(Res.ErrorString)
                Res.Result = False
                Return False
            End If
        End If


        ' The soft reset and InitProc restart the interface with the new home ID before any node
        ' record is written.
        FUNC_ID_SERIAL_API_SOFT_RESET()
        Util.DoWait(6000)
        InitProc()
        Util.DoWait(3000)

        Res.OperationTime = Date.Now


        If CTRL_ChipType = ChipTypes.NEW_ZWAVE Then
            ' Each record is comma separated and needs at least seven fields, with field 0 the
            ' node ID. A short or non-numeric line throws. It is caught below and ends the restore
            ' after the erase has already happened.
            For Line = 2 To UBound(sl)
                Dim LineContents As String = sl(Line)
                Dim LineTemp() As String

                LineContents = LineContents.Replace(vbLf, "")
                If LineContents = "" Then Continue For
                LineTemp = LineContents.Split(CChar(","))
                Try
                    OutBuffer = New Byte(4) {}
                    ' cnt keeps the node ID of the latest record, so after the loop it holds the
                    ' last record's ID, not a count of lines. That value is written into the
                    ' template at 8136 and 9868, or as the single byte further down.
                    cnt = Convert.ToByte(LineTemp(0))

                    ' PutAPI is the base of a table of 5-byte node entries: an offset into the
                    ' template on the LowMem route, otherwise a memory address chosen by
                    ' manufacturer and firmware.
                    Dim PutAPI As Integer
                    If LowMem = True Then
                        PutAPI = &HF8
                    Else
                        If CTRL_ChipType = ChipTypes.NEW_ZWAVE Then
                            If CTRL_MFG = 30 Or CTRL_MFG = 0 Then
                                PutAPI = &HA0B8
                            End If

                            If CTRL_MFG = 22 Then
                                If CTRL_FWVersion = "5.2" Then
                                    PutAPI = &H9EB1
                                ElseIf CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
                                    PutAPI = &H98F8
                                End If
                            End If
                        Else
                            PutAPI = &H19F8
                        End If
                    End If

                    ' The interface's own node gets the fixed first byte &HD3 instead of field 1;
                    ' the test compares the raw text of field 0 with CTRL_Node.
                    If LineTemp(0) = CTRL_Node Then
                        OutBuffer(0) = &HD3
                    Else
                        OutBuffer(0) = Convert.ToByte(LineTemp(1))
                    End If

                    ' Fields 2, 3, 5 and 6 fill bytes 1 to 4; field 4 is used only on the
                    ' older-chip route.
                    OutBuffer(1) = Convert.ToByte(LineTemp(2))
                    OutBuffer(2) = Convert.ToByte(LineTemp(3))
                    OutBuffer(3) = Convert.ToByte(LineTemp(5))
                    OutBuffer(4) = Convert.ToByte(LineTemp(6))

                    ' Entry position is base + (node - 1) * 5. For node 3 on the LowMem route that
                    ' is &HF8 + 10 = 258, so template bytes 258 to 262 are overwritten.
                    If LowMem = True Then
                        Array.Copy(OutBuffer, 0, LowMemBuffer, PutAPI + (cnt - 1) * 5, 5)
                    Else
                        ' Without the template, each entry goes out in its own memory write
                        ' followed by a 100 ms pause, and a failed write stops the restore.
                        Util.LogInfo(gFriendlyName & ": Restoring node information for node " & cnt.ToString & "...", Nothing, "")
                        Res.Status.Add("Restoring node information for node " & cnt.ToString & "...")

                        FuncKey = Nothing
                        MemID += 1

                        FuncKey = FUNC_ID_MEMORY_PUT_BUFFER(PutAPI + (cnt - 1) * 5, OutBuffer, False)
                        If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False) = False Then
                            Res.ErrorString = "Error restoring node info for node " & OutBuffer(3).ToString & ". Transmit did not start or failed."
                            Res.Status.Add(Res.ErrorString)
                            Res.Result = False
                            Return False
                        End If

                        Util.DoWait(100)
                    End If

                    RestoredCount += 1
                Catch ex As Exception
                    Res.ErrorString = "Error restoring node info (" & Util.Erl().ToString & "): " & ex.Message
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End Try
            Next

            ' The patched template is sent back inside an NVM open/close pair. A failed open or
            ' close only sets ErrorString. Only a failed write ends the restore, and writeFailed
            ' is checked after the close, so the close is still sent.
            If LowMem = True Then
                'write it back to NVM
                Util.LogInfo("Saving...", Nothing, "")
                Res.Status.Add("Saving...")
                ' Both template positions receive cnt, the node ID of the last record.
                LowMemBuffer(8136) = cnt
                LowMemBuffer(9868) = cnt
                Dim i As Integer

                Dim progressCnt As Integer
                Dim writeFailed As Boolean
                FuncKey = FUNC_ID_NVRAM_BACKUP_RESTORE(i, Nothing, NVM_BACKUP_OPERATION.NVM_OPEN)
                If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False) = False Then
                    Res.ErrorString = "Error restoring node info for node " & OutBuffer(3).ToString & ". Transmit did not start or failed."
                End If

                Do

                    ' 40 bytes are written while more than 40 remain; the last piece, 1 to 40
                    ' bytes, goes through the Else branch, which ends the loop. For a 100-byte
                    ' image: 0–39, 40–79, then 20 bytes at 80. For exactly 80 bytes, the second 40
                    ' go through the Else, because 40 + 40 is not less than 80.
                    If ((i + 40) < LowMemBuffer.Length) Then
                        Dim outData(39) As Byte
                        Array.Copy(LowMemBuffer, i, outData, 0, 40)

                        FuncKey = FUNC_ID_NVRAM_BACKUP_RESTORE(i, outData, NVM_BACKUP_OPERATION.NVM_WRITE)

                        If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False) = False Then
                            Res.ErrorString = "Error restoring node info for node " & OutBuffer(3).ToString & ". Transmit did not start or failed."
                            writeFailed = True
                            Exit Do
                        End If
                        Util.DoWait(100)
                    Else

                        Dim outData(LowMemBuffer.Length - i - 1) As Byte
                        Array.Copy(LowMemBuffer, i, outData, 0, LowMemBuffer.Length - i)

                        FuncKey = FUNC_ID_NVRAM_BACKUP_RESTORE(i, outData, NVM_BACKUP_OPERATION.NVM_WRITE)
                        If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False) = False Then
                            Res.ErrorString = "Error restoring node info for node " & OutBuffer(3).ToString & ". Transmit did not start or failed."
                            writeFailed = True
                            Exit Do
                        End If
                        Exit Do
                    End If
                    ' A progress line is added every 1000 bytes, that is every 25 chunks.
                    progressCnt += 40
                    If progressCnt >= 1000 Then
                        progressCnt = 0
                        Util.LogInfo(gFriendlyName & ": Restoring Data  " & i.ToString & "...", Nothing, "")
                        Res.Status.Add("Restoring Data " & i.ToString & "...")
                    End If
                    i += 40
                Loop

                FuncKey = FUNC_ID_NVRAM_BACKUP_RESTORE(i, Nothing, NVM_BACKUP_OPERATION.NVM_CLOSE)

                If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False) = False Then
                    Res.ErrorString = "Error restoring node info for node " & OutBuffer(3).ToString & ". Transmit did not start or failed."
                End If

                If writeFailed Then
                    Res.Status.Add(Res.ErrorString)
                    Res.Result = False
                    Return False
                End If


            Else
                ' Without the template, cnt is written as one byte at an address chosen by
                ' manufacturer and firmware; the result of this write is not checked.
                If CTRL_ChipType = ChipTypes.NEW_ZWAVE Then
                    Dim ID() As Byte = New Byte(0) {}

                    Try
                        ID(0) = cnt

                    Catch ex As Exception
                    End Try
                    MemID += 1

                    If CTRL_MFG = 30 Or CTRL_MFG = 0 Then
                        FuncKey = FUNC_ID_MEMORY_PUT_BUFFER(&HC64C, ID, False)
                    End If

                    If CTRL_MFG = 22 Then
                        If CTRL_FWVersion = "5.2" Then
                            FuncKey = FUNC_ID_MEMORY_PUT_BUFFER(&HC445, ID, False)
                        ElseIf CTRL_FWVersion = "5.4" Or CTRL_FWVersion = "5.5" Or CTRL_FWVersion = "5.6" Then
                            FuncKey = FUNC_ID_MEMORY_PUT_BUFFER(&HBE8C, ID, False)
                        End If

                    End If


                    WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False)

                End If

                Util.DoWait(100)
            End If
        Else
            ' Older chips: the seven fields of each record go into bytes 3 to 9 and are passed to
            ' StoreNodeInfo, while bytes 0 to 2 stay zero. Empty lines are skipped but still get
            ' the 100 ms pause.
            For Line = 2 To UBound(sl)
                Dim LineContents As String = sl(Line)
                Dim LineTemp() As String

                LineContents = LineContents.Replace(vbLf, "")
                If LineContents <> "" Then
                    LineTemp = LineContents.Split(CChar(","))
                    Try
                        OutBuffer = New Byte(9) {}
                        OutBuffer(3) = Convert.ToByte(LineTemp(0))

                        Util.LogInfo(gFriendlyName & ": Restoring node information for node " & OutBuffer(3).ToString & "...", Nothing, "")
                        Res.Status.Add("Restoring node information for node " & OutBuffer(3).ToString & "...")

                        OutBuffer(4) = Convert.ToByte(LineTemp(1))
                        OutBuffer(5) = Convert.ToByte(LineTemp(2))
                        OutBuffer(6) = Convert.ToByte(LineTemp(3))
                        OutBuffer(7) = Convert.ToByte(LineTemp(4))
                        OutBuffer(8) = Convert.ToByte(LineTemp(5))
                        OutBuffer(9) = Convert.ToByte(LineTemp(6))

                        FuncKey = Nothing
                        FuncKey = FUNC_ID_ZW_StoreNodeInfo(OutBuffer(3), OutBuffer(4), OutBuffer(5), OutBuffer(6), OutBuffer(7), OutBuffer(8), OutBuffer(9), True)
                        If WaitForFinish(FuncKey, "RestoreNodeInfoFromFile_2", False, False) = False Then
                            Res.ErrorString = "Error restoring node info for node " & OutBuffer(3).ToString & ". Transmit did not start or failed."
                            Res.Status.Add(Res.ErrorString)
                            Res.Result = False
                            Return False
                        End If

                    Catch ex As Exception
                        Res.ErrorString = "Error restoring node info (" & Util.Erl().ToString & "): " & ex.Message
                        Res.Status.Add(Res.ErrorString)
                        Res.Result = False
                        Return False
                    End Try
                End If
                Util.DoWait(100)
            Next
        End If
        ' The final soft reset makes the interface start from the restored data. On serial API 4
        ' and later the capabilities are then requested again.
        Util.DoWait(4000)

        Util.LogInfo(gFriendlyName & ": Node information has been successfully loaded - restarting the controller...", Nothing, "")
        Res.Status.Add("Node information has been successfully loaded - restarting the controller...")
        FUNC_ID_SERIAL_API_SOFT_RESET()
        Util.DoWait(SOFT_RESET_TIME)
        Util.DoWait(1000)
        If CTRL_SerialAPIVersion >= 4 Then
            FuncKey = Nothing
            FuncKey = FUNC_ID_SERIAL_API_GET_CAPABILITIES()
            WaitForFinish(FuncKey, "RestoreNodeInfoFromFile", True, False)
        End If

        ' Success leaves Res.Result as it was; only the failure paths in this method set it.
        Util.LogInfo(gFriendlyName & ": Restore of node information COMPLETE.", Nothing, "")
        Res.Status.Add("Restore of node information COMPLETE.")
        Return True


    End Function

    ''' <summary>
    ''' True when bit &amp;H80 of Capability is set, or when bit &amp;H20 or &amp;H40 of Security is
    ''' set. A node with no LocalRoot entry, or one not marked Exists, gives False. Any node
    ''' IsBeamingNode accepts also passes here.
    ''' </summary>
    Friend Function IsListening(ByVal node_id As Byte) As Boolean
        If LocalRoot(node_id) Is Nothing Then Return False
        If LocalRoot(node_id).Exists = False Then Return False

        If (LocalRoot(node_id).Capability And 128) <> 0 Then
            Return True
        End If

        If (LocalRoot(node_id).Security And 32) = 32 Then Return True

        If (LocalRoot(node_id).Security And 64) = 64 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Tests only Security bits &amp;H20 and &amp;H40 of an existing node; unlike IsListening,
    ''' Capability is ignored.
    ''' </summary>
    Friend Function IsBeamingNode(ByVal node_id As Byte) As Boolean
        If LocalRoot(node_id) Is Nothing Then Return False
        If LocalRoot(node_id).Exists = False Then Return False

        If (LocalRoot(node_id).Security And 32) = 32 Then Return True

        If (LocalRoot(node_id).Security And 64) = 64 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Checks run in order: 255 gives False, an invalid ID True, no network False, a missing
    ''' LocalRoot entry or a failed IsListening test True, the device's IgnorantNonListener flag
    ''' True, and anything else, including a node listing COMMAND_CLASS_SECURITY, gives False.
    ''' </summary>
    Private Function Is_Battery_or_Non_Listener(ByVal Node_ID As Integer) As Boolean

        ' ******************************************************************************************************************
        ' This sub uses the Capability byte To Set a node as a battery (Non - Listening) node.Not sure how accurate this is.
        ' ******************************************************************************************************************

        If Node_ID = 255 Then Return False 'not known yet...

        If InvalidNode(Node_ID) Then Return True

        Dim n As clsZWNetwork_V3dot0 = Nothing
        ' An exception from MyNetwork is handled the same as no network, so the answer is False.
        Try
            n = MyNetwork()
        Catch ex As Exception
            n = Nothing
        End Try
        If n Is Nothing Then Return False

        If LocalRoot(Node_ID) Is Nothing Then Return True


        If Not IsListening(Node_ID) Then
            Return True
        End If

        'check to see if this should be a listening node

        If LocalRoot(Node_ID).Exists Then


            'check for ignore non listener here
            'if this is true then return flag indicating not to treat as non listener here
            If MyNetwork() Is Nothing = True Then Return False
            If MyNetwork.gZWave IsNot Nothing Then
                Dim rd As clsZWaveDevice = Nothing
                ' An exception during the device lookup counts as not found, so the
                ' IgnorantNonListener override is skipped.
                Try
                    rd = MyNetwork.gZWave.Find_Root_Device_Using_ZWave_NodeID(Node_ID)
                Catch ex As Exception
                    rd = Nothing
                End Try

                If rd IsNot Nothing Then
                    If rd.ZWData IsNot Nothing Then
                        If rd.ZWRoot.IgnorantNonListener = True Then Return True
                    End If


                End If

            End If


            ' The result is decided by the first COMMAND_CLASS_SECURITY entry found, which makes it
            ' False.
            If MyNetwork.Classes_Present(Node_ID) Then
                'we know this node must support security, so this device must be physically listening
                If MyNetwork.Classes_Supported(Node_ID) Is Nothing Then Return False
                If MyNetwork.Classes_Supported(Node_ID).Length < 1 Then Return False
                For x As Integer = 0 To MyNetwork.Classes_Supported(Node_ID).Length - 1
                    If MyNetwork.Classes_Supported(Node_ID)(x) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                        'exists as a node in the network, and supports security, so listening node
                        'zero out the listening flag and proceed
                        If (LocalRoot(Node_ID).Security And 64) = 64 Then Return False
                        Return False 'listening node, easy button
                    End If
                Next
            End If

        Else
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' True for manufacturer codes 12 and 30 only.
    ''' </summary>
    Friend Function IsZTroller() As Boolean
        If CTRL_MFG = 12 Or CTRL_MFG = 30 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing unless full initialisation is done, the node ID is valid, the key's FuncID
    ''' is a defined FUNC value, the wait succeeds and the reply frame is longer than 31 bytes.
    ''' </summary>
    Friend Function GetRoutingInfo(ByVal NodeID As Byte, ByVal RemoveNonRepeatingNodes As Boolean, ByVal RemoveBadRoutes As Boolean, ByVal Remove9600Nodes As Boolean) As Byte()
        If InitFull = False Then Return Nothing


        If InvalidNode(NodeID) = True Then Return Nothing
        Dim FuncKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim ResObject As Response_Frame_Object = Nothing
        Dim Success As Boolean


        Try

            FuncKey = FUNC_ID_ZW_GetRoutingInfo(NodeID, RemoveNonRepeatingNodes, RemoveBadRoutes, Remove9600Nodes, False)


            If System.Enum.IsDefined(GetType(Zensys.ZWave.Enums.FUNC), FuncKey.FuncID) Then


                Success = WaitForFinish(FuncKey, "GetRoutingInfo", True, False)
                ResObject = Response.Item(FuncKey)
                If Success = True Then
                    If ResObject Is Nothing = False Then
                        If Not ResObject.Frame Is Nothing AndAlso ResObject.Frame.Length > 31 Then
                            ' Parsed StatusBytes are returned when longer than 28 bytes. Otherwise
                            ' frame bytes 3 to 31 are copied into positions 0 to 28 of a 30-byte
                            ' buffer whose last byte stays zero; for example Frame(3) becomes
                            ' TempBuffer(0) and Frame(31) becomes TempBuffer(28).
                            If ResObject.StatusBytes IsNot Nothing AndAlso ResObject.StatusBytes.Length > 28 Then
                                Return ResObject.StatusBytes
                            Else
                                Try
                                    Dim TempBuffer(29) As Byte
                                    For i As Integer = 0 To 28
                                        TempBuffer(i) = ResObject.Frame(i + 3)
                                    Next
                                    Return TempBuffer
                                Catch ex As Exception
                                    If Globals.gDebugLog Then
                                        Util.LogDebug("Exception processing response object bytes for GET_ROUTING_INFO on node " & NodeID.ToString & ": " & ex.Message, Nothing, "")
                                    End If
                                    Return Nothing
                                End Try
                            End If
                        End If
                    End If
                End If

            End If
            Return Nothing

        Catch ex As ThreadAbortException
            Return Nothing
        Catch ex As Exception
            Util.LogError("Z-Wave GetRoutingInfo_NonQueued (Node " & NodeID.ToString & ") experienced an error and did not succeed: " & ex.Message, Nothing, "")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Each node ID from 1 to &amp;HE8 (232) that already has a LocalRoot entry gets a new root
    ''' object built with a four-byte home ID array and is marked not existing; empty slots stay
    ''' Nothing.
    ''' </summary>
    Private Sub ResetNodes()
        Dim homeid() As Byte = New Byte(3) {}
        Dim i As Byte

        For i = 1 To &HE8
            If LocalRoot(i) Is Nothing Then
                Continue For
            End If

            LocalRoot(i) = New clsZWaveRoot_3dot0(i, homeid)
            LocalRoot(i).Exists = False
        Next
    End Sub

End Class
End Namespace
