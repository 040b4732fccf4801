' Drives an over-the-air firmware update of one Z-Wave device and reports its progress to a web
' caller. StartDeviceFirmwareUpdate reads the device's firmware metadata, fetching it when needed,
' and loads the new image from an encrypted hex, Silicon Labs .gbl or Intel hex file. It then
' computes the image's CRC16 and sends the update request; after that, progress is read back from
' fields on the clsZWaveDevice. GetDeviceFirmwareUpdateStatus is polled to turn those fields into
' text. Once the device says the image is stored, it starts a one-shot timer whose handler marks
' the update done and fetches the new version. The timer, its device and the fetched version live
' in module-level fields, so only one restart wait is pending at a time.
Imports System.Text
Imports System.Diagnostics.CodeAnalysis
Imports System.Threading
Imports System.Threading.Thread
Imports Scheduler
Imports HomeSeerAPI
Imports HSPI_ZWave
Imports System.IO.Ports
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports System
Imports System.Timers


Namespace HSPI_ZWave
Public Module DeviceFirmwareUpdate


    ''' <summary>
    ''' Nothing whenever no restart wait is pending; the status poll checks this so that it never
    ''' creates a second timer.
    ''' </summary>
    Private waitForRestartTimer As System.Timers.Timer = Nothing
    ''' <summary>
    ''' Version reply fetched by the timer handler and shown by the next status poll.
    ''' </summary>
    Private versionInfo As Class_NoObfuscation.ZWaveVersionInfo = Nothing
    ''' <summary>
    ''' Device the pending timer will query; cleared together with the timer in the handler's
    ''' Finally block.
    ''' </summary>
    Private zdForTimer As clsZWaveDevice = Nothing

    Friend Function StartDeviceFirmwareUpdate(ByVal ref As String, ByVal file As String) As Classes_JsonResponse.JsonResponse

        If String.IsNullOrWhiteSpace(ref) Then
            Return New Classes_JsonResponse.JsonResponse("Invalid device ref")
        End If

        If String.IsNullOrWhiteSpace(file) Then
            Return New Classes_JsonResponse.JsonResponse("Invalid firmware file")
        End If

        Try
            ' A ref that is not a number makes Convert.ToInt32 throw, which lands in the catch-all
            ' at the end.
            Dim zd As clsZWaveDevice = DM.Device_Get(Convert.ToInt32(ref))
            If zd Is Nothing Then
                Return New Classes_JsonResponse.JsonResponse(String.Format("Cannot find device with ref {0}", ref))
            End If

            ' Check to see if we already have the firmware version report.
            If (zd.Firmware_Report Is Nothing OrElse zd.Firmware_Report.Length <= 5) Then
                ' We don't have it, or it's a v1 report, try to get it.
                Try
                    Dim b() As Byte = Nothing
                    b = zd.API.App.FIRMWARE_UPDATE_MD_FIRMWARE_GET(zd)
                    If Not b Is Nothing Then
                        ' The first two bytes of the reply are dropped, so the report starts at
                        ' the manufacturer ID; a reply of 7 bytes or fewer leaves Firmware_Report
                        ' unchanged.
                        If b.Length > 7 Then
                            zd.Firmware_Report = New Byte(b.Length - 1) {}
                            Array.Copy(b, 2, zd.Firmware_Report, 0, b.Length - 2)
                        End If
                    End If
                Catch ex As Exception
                    ' A failed fetch clears the report, so the check below returns the "could NOT
                    ' be retrieved" message.
                    zd.Firmware_Report = Nothing
                End Try
            End If
            ' Applies whether the report was cached or just fetched; a report of 5 bytes or fewer
            ' ends the call here.
            If (Not zd.Firmware_Report Is Nothing AndAlso zd.Firmware_Report.Length > 5) Then
                ' Report fields are big-endian byte pairs: bytes 0-1 hold the manufacturer ID, 2-3
                ' the firmware ID, and 4-5 a checksum that is read but discarded. For example,
                ' 0x01,0x0A gives Firmware_MFG 266.
                Dim u As UInt16 = zd.Firmware_Report(0)
                u <<= 8
                u = u Or zd.Firmware_Report(1)
                zd.Firmware_MFG = u
                u = zd.Firmware_Report(2)
                u <<= 8
                u = u Or zd.Firmware_Report(3)
                zd.Firmware_ID = u
                u = zd.Firmware_Report(4)
                u <<= 8
                u = u Or zd.Firmware_Report(5)
                ' CRC16 here to skip
                u = 0
                ' The fragment size is read only from reports of at least 10 bytes; shorter ones
                ' fall through to the default below.
                If zd.Firmware_Report.Length > 9 Then
                    ' E.g. bytes 0x01,0x00 give a fragment size of 256, and 0x00,0x20 give 32.
                    u = zd.Firmware_Report(8)
                    u <<= 8
                    u = u Or zd.Firmware_Report(9)
                End If
                ' For non-compliant devices with no value in this field. Happens more than you'd think.
                If u = 0 Then
                    ' For example, a 10-byte report with zeros in bytes 8-9, or any report of 6 to
                    ' 9 bytes, ends with a fragment size of 40.
                    u = 40
                End If
                zd.Firmware_Max_Frag_Size = u
            Else
                Return New Classes_JsonResponse.JsonResponse("Firmware version information could NOT be retrieved. Please make sure the device is communicating")
            End If


            ' Read the new Firmware update into memory now. There are currently
            ' two different file types to handle. Binary files work well for PIC,
            ' Intel Hex 32 files work fine on Intel devices too! We handle either one.

            If (System.IO.File.Exists(Util.FixPath(file.Trim))) Then
                ' sx records which reader branch was taken and is reported as the error number if
                ' reading fails: 1 for .hec, 3 for .gbl, 2 for anything else.
                Dim sx As String = ""
                Dim c As Short

                Try
                    Dim raw_data As SortedList(Of Short, List(Of Byte))
                    ' Only the extension picks the reader, and the name is lowercased first, so
                    ' .HEC and .Gbl match too.
                    If (file.ToLower.EndsWith(".hec")) Then
                        sx = "1"
                        ' encrypted file
                        Dim cfildata As String = IO.File.ReadAllText(Util.FixPath(file.Trim))
                        cfildata = CryptoAPI.DecryptData(cfildata, Util.s1 & Util.s2 & Util.s3 & Util.s4 & Util.s5 & Util.s6 & Util.s7 & Util.s8 & Util.s9, "", "")
                        ' The decrypted text is parsed as Intel hex in memory, then flattened to
                        ' bytes the same way as the plain hex branch.
                        raw_data = Zensys.Utils.Util.ReadIntelHexData(cfildata, 255)
                        zd.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(raw_data, 255)
                    ElseIf (file.ToLower.EndsWith(".gbl")) Then
                        sx = "3"
                        ' Silicon labs binary format
                        zd.FIRMWARE_UPDATE = System.IO.File.ReadAllBytes(Util.FixPath(file.Trim))
                    Else
                        sx = "2"
                        ' Files with any other extension are read from disk as Intel hex.
                        raw_data = Zensys.Utils.Util.ReadIntelHexFile(Util.FixPath(file.Trim), 255)
                        zd.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(raw_data, 255)
                    End If
                    ' The CRC covers the whole flattened image, but it is kept only if the image
                    ' passes the size test below.
                    c = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(zd.FIRMWARE_UPDATE))

                Catch ex As Exception
                    Return New Classes_JsonResponse.JsonResponse(String.Format("Error reading firmware file {0} : {1} Error #: {2}", file, ex.Message, sx))
                End Try
                ' An image of 200 bytes or fewer clears the CRC here. A CRC of zero,
                ' including a computed one, ends the call with "Invalid Firmware CRC".
                If Not zd.FIRMWARE_UPDATE Is Nothing AndAlso zd.FIRMWARE_UPDATE.Length > 200 Then
                    ' 200 bytes is the smallest size of a firmware file I've seen.
                    zd.Firmware_CRC = c
                Else
                    zd.Firmware_CRC = 0
                End If
            Else
                Return New Classes_JsonResponse.JsonResponse(String.Format("The file {0} was not found and the update cannot proceed", file))
            End If

            ' Initialize
            zd.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
            zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized

            ' Only a nonzero CRC sends the update request; zero means the image was missing, was
            ' 200 bytes or fewer, or hashed to zero.
            If zd.Firmware_CRC <> 0 Then
                ' BitConverter gives little-endian bytes on little-endian machines, so 0x1E yields
                ' 1E 00 00 00; bytes 1 and 0 are swapped into fwMfgIdBytes to send 00 1E, high
                ' byte first.
                Dim ManufBytes() As Byte
                Dim fwIDbytes(1) As Byte
                Dim fwCRCbytes(1) As Byte
                Dim fwMfgIdBytes(1) As Byte

                ' Send firmware update request
                If (zd.Firmware_MFG = 30) Then
                    ' When the report's manufacturer is 30 (0x1E), that value is sent instead of
                    ' the root device's Manufacturer_ID.
                    ManufBytes = BitConverter.GetBytes(&H1E)
                Else
                    ManufBytes = BitConverter.GetBytes(zd.ZWRoot.Manufacturer_ID)
                End If

                If Not ManufBytes Is Nothing AndAlso ManufBytes.Length > 1 Then

                    fwMfgIdBytes(0) = ManufBytes(1)
                    fwMfgIdBytes(1) = ManufBytes(0)
                    ' Unlike the manufacturer bytes, ID and CRC go low byte first, e.g. CRC 0x1234
                    ' -> 34 12. The update request writes them reversed, so they go out high byte
                    ' first.
                    fwIDbytes(0) = Convert.ToByte(zd.Firmware_ID And &HFF)
                    fwIDbytes(1) = Convert.ToByte((zd.Firmware_ID And &HFF00) >> 8)
                    fwCRCbytes(0) = Convert.ToByte(zd.Firmware_CRC And &HFF)
                    fwCRCbytes(1) = Convert.ToByte((zd.Firmware_CRC And &HFF00) >> 8)
                    ' Set before the request goes out; the status poll shows this state as
                    ' Receiving...
                    zd.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication
                    zd.API.App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_GET(zd, fwMfgIdBytes, fwIDbytes, fwCRCbytes)
                    ' Reset after the request; the status poll adds its "Count: x of y" text only
                    ' once this rises above zero.
                    zd.Firmware_Byte_Count = 0

                Else
                    Return New Classes_JsonResponse.JsonResponse("Invalid Manufacturer ID bytes")
                End If
            Else
                Return New Classes_JsonResponse.JsonResponse("Invalid Firmware CRC")
            End If

        Catch ex As Exception
            Return New Classes_JsonResponse.JsonResponse(String.Format("Exception in StartDeviceFirmwareUpdate(End Catch-All): {0}", ex.Message))
        End Try

        ' An empty message means the request was sent; progress is then read through
        ' GetDeviceFirmwareUpdateStatus.
        Return New Classes_JsonResponse.JsonResponse("")

    End Function

    Friend Function GetDeviceFirmwareUpdateStatus(ByVal ref As String) As Classes_JsonResponse.JsonResponseStatus

        If String.IsNullOrWhiteSpace(ref) Then
            Return New Classes_JsonResponse.JsonResponseStatus("Invalid device ref", False, False)
        End If

        Try
            Dim zd As clsZWaveDevice = DM.Device_Get(Convert.ToInt32(ref))
            If zd Is Nothing Then
                Return New Classes_JsonResponse.JsonResponseStatus(String.Format("Cannot find device with ref {0}", ref), False, False)
            End If

            ' Both status values are turned into text here; whether the completion text is empty
            ' decides IsRunning below.
            Dim fwStatus As String = ZWave_Utils.Firmware_Update_Status_Text(zd.Firmware_Status)
            Dim fwComplStatus As String = ZWave_Utils.Firmware_Update_Completion_Status_Text(zd.Firmware_Completion_Status)
            Dim res As New Classes_JsonResponse.JsonResponseStatus
            Dim sb As New StringBuilder
            sb.Append("Firmware Update Status: ")
            If zd.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication Then
                ' Status stays at Requires_authentication while the image is being transferred
                sb.Append("Receiving...")
            Else
                sb.Append(fwStatus)
            End If
            If zd.Firmware_Byte_Count > 0 AndAlso zd.FIRMWARE_UPDATE IsNot Nothing Then
                sb.Append(String.Format(" Count: {0} of {1}", zd.Firmware_Byte_Count.ToString, zd.FIRMWARE_UPDATE.Length))
            End If
            sb.AppendLine()
            ' A nonempty completion text means the device has reported an outcome, so IsRunning
            ' goes False and Response carries that text; the restart and done checks below can
            ' override both.
            If Not String.IsNullOrWhiteSpace(fwComplStatus) Then
                res.IsRunning = False
                sb.Append("Firmware Completion Status: ")
                sb.AppendLine(fwComplStatus)
                res.Response = fwComplStatus
            Else
                res.IsRunning = True
            End If
            res.Log = sb.ToString()
            ' Both "image stored" outcomes keep IsRunning True and, if no wait is pending, start
            ' the restart timer.
            If (zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_device_restarting) Or (zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_restart_required) Then
                If (waitForRestartTimer Is Nothing) Then
                    ' start timer.
                    zdForTimer = zd
                    versionInfo = Nothing
                    waitForRestartTimer = New System.Timers.Timer()
                    ' A wait of 0 seconds defaults to 30000 ms; otherwise, for example, a wait of
                    ' 45 seconds gives 45000 ms.
                    If (zd.Firmware_Update_Wait_Time_Secs = 0) Then
                        waitForRestartTimer.Interval = 30000
                    Else
                        waitForRestartTimer.Interval = zd.Firmware_Update_Wait_Time_Secs * 1000
                    End If
                    ' AutoReset False makes the timer fire once; the handler then clears
                    ' waitForRestartTimer so a later update can start a new one.
                    waitForRestartTimer.AutoReset = False
                    AddHandler waitForRestartTimer.Elapsed, New ElapsedEventHandler(AddressOf OnWaitForRestartTimerElapsed)
                    waitForRestartTimer.Start()
                End If
                res.IsRunning = True
            End If

            ' Reached only after the timer handler has run; Response shows the fetched version, or
            ' is empty when no version was fetched.
            If zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion Then
                res.Success = True
                If versionInfo IsNot Nothing Then
                    res.Response = "Version: " & versionInfo._AppString.ToString
                Else
                    res.Response = ""
                End If
            End If
            Return res


        Catch ex As Exception
            Return New Classes_JsonResponse.JsonResponseStatus(String.Format("Exception in GetDeviceFirmwareUpdateStatus(End Catch-All): {0}", ex.Message), False, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs on a timer thread. The completion status is set before the version request, so a failed
    ''' request still ends the update as done, with versionInfo left Nothing.
    ''' </summary>
    Private Sub OnWaitForRestartTimerElapsed(source As Object, e As ElapsedEventArgs)
        ' get the version info for the device.
        Try
            zdForTimer.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion
            versionInfo = zdForTimer.API.App.VERSION_VERSION_GET(zdForTimer.Node_ID, False)
        Catch ex As Exception

        Finally
            ' Clearing both fields lets the next stored-image poll create a fresh timer.
            waitForRestartTimer = Nothing
            zdForTimer = Nothing
        End Try
    End Sub

    Friend Function CancelDeviceFirmwareUpdate(ByVal ref As String) As Classes_JsonResponse.JsonResponse

        If String.IsNullOrWhiteSpace(ref) Then
            Return New Classes_JsonResponse.JsonResponse("Invalid device ref")
        End If

        Try
            Dim zd As clsZWaveDevice = DM.Device_Get(Convert.ToInt32(ref))
            If zd Is Nothing Then
                Return New Classes_JsonResponse.JsonResponse(String.Format("Cannot find device with ref {0}", ref))
            End If

            ' Cancel FW update
            zd.Firmware_ID = 0
            ' Clearing Firmware_Report makes the next StartDeviceFirmwareUpdate fetch the metadata
            ' again, and clearing the image stops the status poll from showing a byte count.
            zd.Firmware_CRC = 0
            zd.Firmware_Abort = False
            zd.Firmware_Record_Sent = 0
            zd.Firmware_Report = Nothing
            zd.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
            zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized
            zd.FIRMWARE_UPDATE = Nothing


        Catch ex As Exception
            Return New Classes_JsonResponse.JsonResponse(String.Format("Exception in CancelDeviceFirmwareUpdate(End Catch-All): {0}", ex.Message))
        End Try

        Return New Classes_JsonResponse.JsonResponse("")

    End Function


End Module
End Namespace
