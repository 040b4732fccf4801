' Maps Z-Wave protocol and SDK version strings to NVM image identifiers, and drives backup and
' restore of controller memory. A restore runs in steps. GetDestinationNVM or CreateNVMBinFile
' derive an identifier through GenerateNvmIdFromSdkVersion. CreateNVMBinFile uploads a source file
' for conversion and saves the reply as out.bin. WriteNVMBinFileToChip erases the controller and
' streams a file into its NVM. CreateJsonBackupFile separately writes a JSON node table from
' in-memory node objects. Most failures are reported through the ControllerFunction passed in, via
' ErrorString, Result or Status.
Namespace HSPI_ZWave
Class BackupRestoreNodes


    ''' <summary>
    ''' Reads the parts before and after the first dot as integers and combines them as
    ''' major*100+minor. So "6.02" and "6.2" both give 602, which maps to "6.81.01". Input without a
    ''' dot or with a non-numeric part throws inside the Try and yields an empty string, as does the
    ''' value 412.
    ''' </summary>
    Friend Shared Function GenerateSdkVersionFromProtocolVersion(ByVal version_string As String) As String

        Dim ret As String = ""
        Try

            Dim nums() As String = version_string.Split(".")
            Dim left As Int32 = Convert.ToInt32(nums(0))
            Dim right As Int32 = Convert.ToInt32(nums(1))

            Dim ver As Int32 = left * 100 + right

            Select Case ver

                Case 412
                    Exit Select
                Case 414
                    ret = "6.60.00"
                Case 433
                    ret = "6.61.00"
                Case 462
                    ret = "6.61.01"
                Case 428
                    ret = "6.70.00"
                Case 445
                    ret = "6.70.01"
                Case 460
                    ret = "6.71.00"
                Case 461
                    ret = "6.71.01"
                Case 502
                    ret = "6.71.02"
                Case 503
                    ret = "6.71.03"
                Case 601
                    ret = "6.81.00"
                Case 602
                    ret = "6.81.01"
                Case 603
                    ret = "6.81.02"
                Case 604
                    ret = "6.81.03"
                Case 605
                    ret = "6.81.04"
                Case 606
                    ret = "6.81.05"
                Case 700
                    ret = "7.00.00"
                Case 711
                    ret = "7.11.00"
                Case 712
                    ret = "7.12.00"
                Case 713
                    ret = "7.13.00"
                Case 714
                    ret = "7.14.00"

                Case Else

                    ' Unlisted values fall back to a wildcard by major version: "6.10" gives 610
                    ' and so "6.8x.xx". Majors other than 6, 7 or 8 leave the result empty.
                    If left = 6 Then
                        ret = "6.8x.xx"
                    ElseIf left = 7 Then
                        ret = "7.xx.xx"
                    ElseIf left = 8 Then
                        ret = "8.xx.xx"
                    End If

            End Select

        Catch ex As Exception

        End Try


        Return ret

    End Function

    ''' <summary>
    ''' The Static ret keeps its value across calls. A Nothing sdk_ver therefore returns the
    ''' identifier from the last call that reached the end, or an empty string before any such call.
    ''' The early bridge7.x returns do not update it. Library types 7, 1 and 2 give the prefixes
    ''' bridge, static and portable; any other gives ERROR.
    ''' </summary>
    Private Shared Function GenerateNvmIdFromSdkVersion(ByVal sdk_ver As String, ByVal library_type As Byte) As String


        Static ret As String = ""

        If sdk_ver Is Nothing Then Return ret


        ' The 7-character prefix compare matches "7.11.00". Any other version whose first
        ' character sorts after '6', such as "7.12.00" or "8.xx.xx", becomes "bridge7.12" whatever
        ' the library type.
        If String.Compare("7.11.00", 0, sdk_ver, 0, 7) = 0 Then
            Return "bridge7.11"
        ElseIf sdk_ver(0) > "6"c Then
            Return "bridge7.12"
        End If

        Dim sdk_type As String = ""

        Select Case library_type

            Case 7
                sdk_type = "bridge"
            Case 1
                sdk_type = "static"
            Case 2
                sdk_type = "portable"
            Case Else
                sdk_type = "ERROR"
        End Select

        ' The first three characters give the suffix: "6.71.03" with type 1 yields "static6.7",
        ' and "6.81.01" with type 7 yields "bridge6.8". Only "6.81.00" is mapped to the 6.7 suffix
        ' instead.
        If String.Compare(sdk_ver, 0, "6.81.00", 0, 7) = 0 Then
            ret = sdk_type & "6.7"
        Else
            ret = sdk_type & sdk_ver.Substring(0, 3)
        End If

        Return ret

    End Function


    ''' <summary>
    ''' Returns True only when every chunk was confirmed. The order is: erase, soft reset with a 6 s
    ''' wait, InitProc and a 3 s wait, NVM open, writes, close, a second soft reset, then a
    ''' capabilities refresh for serial API version 4 or above. The final reset runs whether or not
    ''' a write failed. An exception after the file is read returns False with no status entry.
    ''' </summary>
    Friend Shared Function WriteNVMBinFileToChip(ByVal filename As String, ByRef APITarget As ZWaveAPI, ByRef Res As ControllerFunction) As Boolean

        Dim err As Boolean

        Dim offset As Integer
        Dim bytes_written As Integer

        Dim ByteArray() As Byte

        Try
            ByteArray = System.IO.File.ReadAllBytes(filename)
        Catch ex As Exception
            Res.ErrorString = "File error: " & ex.Message
            Res.Result = False
            Return False
        End Try

        Try


            'FIRST, ERASE THE EXISTING NVM
            If Not APITarget.EraseController(False, True, False, Res) Then
                Res.ErrorString = "Error sending ERASE CONTROLLER command to the interface."
                Res.Status.Add(Res.ErrorString)
                Res.Result = False
                Return False
            End If

            'Perform a software reset before writing anything
            APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()


            Util.DoWait(6000)
            APITarget.InitProc()

            'Wait 3 seconds before sending any command
            Util.DoWait(3000)

            Res.OperationTime = Now

            Dim r As New ZW_ConstantsEnums.ZW_Response_Frame_Keys

            ' offset is still 0 here. If the open is not confirmed, err is set and no writes or
            ' close are sent, but the later reset still runs.
            r = APITarget.FUNC_ID_NVRAM_BACKUP_RESTORE(offset, Nothing, ZWaveAPI.NVM_BACKUP_OPERATION.NVM_OPEN)

            If Not APITarget.WaitForFinish(r, "RestoreNodeInfoFromFile_2", False, False) Then
                Res.ErrorString = "Error restoring node info for node. Transmit did not start or failed."
                err = True
            Else

                Do

                    ' bytes_written only paces progress messages. It grows by 40 per pass and
                    ' resets at 1000, so a message appears every 25 passes, the first where offset
                    ' is 960.
                    bytes_written += 40

                    If bytes_written >= 1000 Then

                        bytes_written = 0

                        Util.LogInfo(APITarget.gFriendlyName & ": Restoring Data  " & offset.ToString & "...", Nothing, "")
                        Res.Status.Add("Restoring Data " & offset.ToString & "...")

                    End If

                    ' Full 40-byte chunks go out while more than 40 bytes remain past offset;
                    ' otherwise the remaining 1 to 40 bytes are sent and the loop ends. A 100-byte
                    ' file is written at 0, 40 and 80, the last write carrying 20 bytes. An
                    ' 80-byte file ends with a full write at 40. An empty file sends one
                    ' zero-length write.
                    If offset + 40 < ByteArray.Length Then

                        Dim data(39) As Byte

                        Array.Copy(ByteArray, offset, data, 0, 40)

                        r = APITarget.FUNC_ID_NVRAM_BACKUP_RESTORE(offset, data, ZWaveAPI.NVM_BACKUP_OPERATION.NVM_WRITE)

                        ' Each write gets one retry after 100 ms. A second failure sets err and
                        ' jumps straight to the close.
                        If Not APITarget.WaitForFinish(r, "RestoreNodeInfoFromFile_2", False, False) Then
                            Util.DoWait(100)
                            r = APITarget.FUNC_ID_NVRAM_BACKUP_RESTORE(offset, data, ZWaveAPI.NVM_BACKUP_OPERATION.NVM_WRITE)
                            If Not APITarget.WaitForFinish(r, "RestoreNodeInfoFromFile_2", False, False) Then
                                Res.ErrorString = "Error restoring node info for node. Transmit did not start or failed."
                                err = True
                                Exit Do
                            End If
                        End If

                        Util.DoWait(50)

                    Else

                        ' Note: the old VB6 ZWI program broke the file into 16 byte chunks, but SDK 6.81 allows 40 bytes per write

                        Dim data(ByteArray.Length - offset - 1) As Byte

                        Array.Copy(ByteArray, offset, data, 0, ByteArray.Length - offset)

                        r = APITarget.FUNC_ID_NVRAM_BACKUP_RESTORE(offset, data, ZWaveAPI.NVM_BACKUP_OPERATION.NVM_WRITE)

                        If Not APITarget.WaitForFinish(r, "RestoreNodeInfoFromFile_2", False, False) Then
                            Util.DoWait(100)
                            r = APITarget.FUNC_ID_NVRAM_BACKUP_RESTORE(offset, data, ZWaveAPI.NVM_BACKUP_OPERATION.NVM_WRITE)
                            If Not APITarget.WaitForFinish(r, "RestoreNodeInfoFromFile_2", False, False) Then
                                Res.ErrorString = "Error restoring node info for node. Transmit did not start or failed."
                                err = True
                                Exit Do
                            End If
                        End If

                        Exit Do

                    End If

                    offset += 40

                Loop

                ' The close is sent after a failed write too, at the offset reached, and its reply
                ' is not acted on.
                r = APITarget.FUNC_ID_NVRAM_BACKUP_RESTORE(offset, Nothing, ZWaveAPI.NVM_BACKUP_OPERATION.NVM_CLOSE)

                If Not APITarget.WaitForFinish(r, "RestoreNodeInfoFromFile_2", False, False) Then
                End If
            End If

            Util.DoWait(4000)

            If Not err Then
                Util.LogInfo(APITarget.gFriendlyName & ": Node information has been successfully loaded - restarting the controller...", Nothing, "")
                Res.Status.Add("Node information has been successfully loaded - restarting the controller...")
            End If

            APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
            Util.DoWait(APITarget.SOFT_RESET_TIME)
            Util.DoWait(1000)

            If APITarget.CTRL_SerialAPIVersion >= 4 Then
                Dim x As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
                x = APITarget.FUNC_ID_SERIAL_API_GET_CAPABILITIES()
                APITarget.WaitForFinish(x, "RestoreNodeInfoFromFile", True, False)
            End If

            If Not err Then
                Util.LogInfo(APITarget.gFriendlyName & ": Restore of node information COMPLETE.", Nothing, "")
                Res.Status.Add("Restore of node information COMPLETE.")
                Return True
            Else
                Util.LogInfo(APITarget.gFriendlyName & ": Restore of node information FAILED.", Nothing, "")
                Res.Status.Add("Restore of node information FAILED.")
                Return False
            End If
        Catch ex As Exception
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Accepts only the ZW0400IC and ZW0400IC_Dual chip types. Any other type, or an exception
    ''' reading it, gives False.
    ''' </summary>
    Friend Shared Function DestinationInterfaceOkForRestore(ByRef APITarget As ZWaveAPI) As Boolean
        Try

            If APITarget.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW0400IC Or APITarget.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW0400IC_Dual Then
                Return True
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns "error" for an unsupported identifier or a missing file, and an empty string on
    ''' success. After an exception it records the message and reaches the end without a Return, so
    ''' it yields Nothing. library_type is converted implicitly to Byte, so "7" becomes 7, while a
    ''' non-numeric value throws into the Catch.
    ''' </summary>
    Friend Shared Function CreateNVMBinFile(ByVal filename As String, ByVal sdk_ver As String, ByVal library_type As String, ByRef Res As ControllerFunction) As String


        Try

            Dim nvm_id As String = ""

            nvm_id = GenerateNvmIdFromSdkVersion(sdk_ver, library_type)

            ' Only the listed bridge and static identifiers pass. Portable, ERROR-prefixed and
            ' empty identifiers are rejected.
            Select Case nvm_id

                Case "bridge7.12"
                Case "bridge7.11"
                Case "bridge6.8"
                Case "bridge6.7"
                Case "bridge6.6"
                Case "static6.8"
                Case "static6.7"
                Case "static6.6"
                Case Else
                    nvm_id = ""
                    Res.Status.Add("Error, the destination interface is unsupported for a restore. Contact Northwind support for assistance.")
                    Return "error"
            End Select

            filename = Util.FixPath(filename)

            If Not System.IO.File.Exists(filename) Then
                Res.Status.Add("Error, unable to find the file: " & filename)
                Return "error"
            End If

            Dim client As New System.Net.WebClient
            Dim url As String = "https://zwaveconvert.example/zwaveconvert/convert.ashx?sdk=" & nvm_id
            Console.WriteLine("Uploading {0} to {1} ...", filename, url)
            Dim responseArray As Byte() = client.UploadFile(url, filename)

            ' The converted image lands at this fixed path rather than being returned.
            ' WriteAllBytes overwrites an existing file even if the Delete above fails.
            Dim path As String = Util.FixPath(System.Environment.CurrentDirectory & "\Data\Z-Wave\out.bin")

            If System.IO.File.Exists(path) Then
                Try
                    System.IO.File.Delete(path)
                Catch ex As Exception
                End Try
            End If

            System.IO.File.WriteAllBytes(path, responseArray)

            Return ""
        Catch ex As Exception
            Res.ErrorString = "Error creating NVM file: " & ex.Message
            Res.Status.Add(Res.ErrorString)
        End Try

    End Function


    ''' <summary>
    ''' Passing Nothing returns the identifier cached in GenerateNvmIdFromSdkVersion's Static
    ''' variable from an earlier call.
    ''' </summary>
    Friend Shared Function GetDestinationNVM(ByVal sdk_ver As String, ByVal library_type As Byte) As String

        Dim ret As String

        Try

            'return the nvm id based on the specified SDK, or the CPU inteface
            ret = GenerateNvmIdFromSdkVersion(sdk_ver, library_type)

        Catch ex As Exception

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Runs zw_programmer.exe with -t -s and the port, and finds the output line starting with
    ''' "Serial version". It splits that line on commas and returns the first trimmed token starting
    ''' with NVM, minus five characters: a token "NVM: 6.07" gives "6.07". Trim also drops a
    ''' carriage return left by splitting on LF. No match or an exception returns an empty string.
    ''' </summary>
    Friend Shared Function GetDestinationNVMOld(ByVal port As String) As String
        Try

            Dim obj As New LinuxCommand

            Dim exit_code As Integer

            Dim output As String = ""

            exit_code = obj.Execute(Util.FixPath(System.Environment.CurrentDirectory & "\bin\Z-Wave\zw_programmer.exe"), "-t -s " & port, True, output)

            Console.WriteLine("Function output: " & output)

            Dim lines() As String

            lines = output.Split(vbLf)

            For Each line As String In lines

                ' zw_programmer -t

                If line.StartsWith("Serial version") Then

                    Dim nums() As String
                    nums = line.Split(",")

                    For Each num As String In nums

                        num = num.Trim

                        If num.StartsWith("NVM") Then
                            ' 6.07
                            Return num.Substring(5)
                        End If

                    Next

                End If

            Next

        Catch ex As Exception
            Console.WriteLine("Error in CheckDestinationSDK: " & ex.Message)

        End Try

        Return ""

    End Function


    ''' <summary>
    ''' Adds one node-table entry for each node among indexes 1 to 232 whose Exists is set, so nodes
    ''' needs at least 233 elements. lastUsedNodeId is the highest such index, or 0 if none exists.
    ''' The function returns an empty string whether or not the write succeeded; failures go only to
    ''' the console.
    ''' </summary>
    Friend Shared Function CreateJsonBackupFile(ByVal fname As String, ByVal net As clsZWNetwork_V3dot0, ByVal nodes() As clsZWaveRoot_3dot0, ByVal homeid() As Byte, ByVal controller_nodeid As Byte, ByVal protocol_version As String) As String

        Dim BackupRoot As New NodeBackup

        Dim address As Integer
        Dim this_hex As String
        Dim home_id As String

        Dim i As Integer

        Try
            BackupRoot.backupInfo.date = Date.Now.ToString
            BackupRoot.backupInfo.backupFormatVersion = 1
            BackupRoot.backupInfo.sourceProtocolVersion = "6.81.00"
            BackupRoot.backupInfo.sourceAppVersion = "6.81.00"


            For i = 1 To 232

                If nodes(i) Is Nothing Then

                ElseIf nodes(i).Exists = True Then

                    Dim temp As New NodeTable

                    ' Keeps the highest existing node id, which is later written as lastUsedNodeId.
                    If i > address Then address = i

                    temp.nodeId = i.ToString
                    temp.controllerSucUpdateIndex = 255
                    temp.nodeInfo.specific = (nodes(i).SpecificType)
                    temp.nodeInfo.generic = nodes(i).GenericType
                    temp.nodeInfo.capability = (nodes(i).Capability)
                    temp.nodeInfo.security = (nodes(i).Security)
                    temp.nodeInfo.reserved = (nodes(i).Reserved)

                    BackupRoot.zwController.nodeTable.Add(temp)


                End If

            Next


            BackupRoot.zwController.sucState.lastIndex = 1

            For i = 1 To 64

                Dim temp As New UpdateNodeList
                BackupRoot.zwController.sucState.updateNodeList.Add(temp)

            Next

            BackupRoot.zwController.nodeId = 0

            ' The first four homeid bytes become zero-padded uppercase hex, so bytes &HC1, &H02,
            ' &H0A, &HFF give "0xC1020AFF".
            home_id = "0x"
            this_hex = Hex(homeid(0))
            If Len(this_hex) = 1 Then this_hex = "0" & this_hex
            home_id &= this_hex
            this_hex = Hex(homeid(1))
            If Len(this_hex) = 1 Then this_hex = "0" & this_hex
            home_id &= this_hex
            this_hex = Hex(homeid(2))
            If Len(this_hex) = 1 Then this_hex = "0" & this_hex
            home_id &= this_hex
            this_hex = Hex(homeid(3))
            If Len(this_hex) = 1 Then this_hex = "0" & this_hex
            home_id &= this_hex

            BackupRoot.zwController.ownHomeId = home_id
            BackupRoot.zwController.learnedHomeId = "0x00000000"

            BackupRoot.zwController.staticControllerNodeId = controller_nodeid
            BackupRoot.zwController.controllerConfiguration = &H1C

            BackupRoot.zwController.systemState = 0
            BackupRoot.zwController.lastUsedNodeId = address
            BackupRoot.zwController.cmdClassList = New Integer() {94, 134, 114, 122, 115, 34, 133, 89, 112, 86, 90, 108, 85, 122, 116, 152, 159}

            BackupRoot.appConfig.watchdogStarted = 0
            BackupRoot.appConfig.powerLevelNormal = New Integer(2) {}
            BackupRoot.appConfig.powerLevelLow = New Integer(2) {}
            '1
            BackupRoot.appConfig.powerMode = 1
            '0
            BackupRoot.appConfig.powerModeExtintEnable = 0
            '0, 0, 1, 104
            BackupRoot.appConfig.powerModeWutTimeout = New Integer() {0, 0, 1, 104}
            '1
            BackupRoot.appConfig.rfRegion = 1
            '0
            BackupRoot.appConfig.txPower = 0
            BackupRoot.appConfig.power0dbmMeasured = 0

            Dim settings As New Newtonsoft.Json.JsonSerializerSettings
            ' TypeNameHandling.Auto adds type names to the JSON only where a runtime type differs
            ' from the declared type.
            settings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto

            Dim file_contents As String = Newtonsoft.Json.JsonConvert.SerializeObject(BackupRoot, settings)

            System.IO.File.WriteAllText(fname, file_contents)

        Catch ex As Exception
            Console.WriteLine("Error creating JSON backup file: " & ex.Message & ex.StackTrace)
            Dim st As New System.Diagnostics.StackTrace(ex, True)
            Console.WriteLine("Line: " & st.GetFrame(0).GetFileLineNumber.ToString, "Error")
        End Try


        Return ""

    End Function


End Class
End Namespace
