' Builds HTML fragments for a Z-Wave device's settings and firmware-update pages, and looks up
' default UI names for devices from the loaded device settings list. The two name lookups scan
' zwave_settings_all.ZwaveSettingsDevices for the first entry that matches manufacturer, product
' id and product type. ZWave_Settings and ZWave_FirmwareUpdate check their arguments and then
' delegate. ConfigDevice_FirmwareUpdate reads or caches the device's firmware report and picks one
' of several table layouts from the transfer state kept on the clsZWaveDevice. It also loads and
' checksums the chosen firmware file, so the Start button appears only once an image has been
' read.
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits clsPageBuilder

    ''' <summary>
    ''' Returns the first matching entry's default_device_name_for_ui, or "" when nothing matches,
    ''' the settings list is missing, or an exception occurs. product_id and product_type are
    ''' collections, so one entry can cover several products by Contains. One fixed combination of
    ''' ids is answered before the list is consulted.
    ''' </summary>
    Public Function GetDefaultRootNameForUI(ByVal man_id As Integer, ByVal man_prod_id As Integer, ByVal man_prod_type As Integer) As String
        Try
            If (man_id = 543) And (man_prod_id = 2) And (man_prod_type = 3) Then Return "Dome Water Valve"
            If Not zwave_settings_all Is Nothing Then
                If Not zwave_settings_all.ZwaveSettingsDevices Is Nothing Then
                    For Each vs As ZwaveSettingsDevice In zwave_settings_all.ZwaveSettingsDevices
                        If Not vs Is Nothing Then
                            ' Uses And, not AndAlso, so all three tests run even after one fails;
                            ' a null product_id or product_type throws and ends in the catch,
                            ' returning "".
                            If (vs.manufacturer_id = man_id) And (vs.product_id.Contains(man_prod_id)) And (vs.product_type.Contains(man_prod_type)) Then
                                Return vs.default_device_name_for_ui
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error in GetDefaultNameForUI: " & ex.Message)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Finds a child name keyed by command class type. A device entry that matches but has no key
    ''' for classname does not end the search; the outer loop goes on, so a later matching entry can
    ''' still supply the name. Returns "" when nothing is found or on error.
    ''' </summary>
    Public Function GetDefaultChildNameForUI(ByVal man_id As Integer, ByVal man_prod_id As Integer, ByVal man_prod_type As Integer, classname As Zensys.ZWave.CommandClasses.Types) As String
        Try
            If Not zwave_settings_all Is Nothing Then
                If Not zwave_settings_all.ZwaveSettingsDevices Is Nothing Then
                    For Each vs As ZwaveSettingsDevice In zwave_settings_all.ZwaveSettingsDevices
                        If Not vs Is Nothing Then
                            If (vs.manufacturer_id = man_id) And (vs.product_id.Contains(man_prod_id)) And (vs.product_type.Contains(man_prod_type)) Then
                                For Each suf As KeyValuePair(Of Integer, String) In vs.default_child_names
                                    ' The Integer key is compared with the Types enum value, so
                                    ' the dictionary keys must hold the numeric command class
                                    ' values.
                                    If suf.Key = classname Then Return suf.Value
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error in GetDefaultChildNameForUI: " & ex.Message)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' ID and label are ByRef, so a null label is replaced by "" in the caller's variable as well.
    ''' A null ID yields no markup at all.
    ''' </summary>
    Private Function FormButton(ByRef ID As String, ByRef label As String, ByVal PageName As String, Optional SubmitForm As Boolean = True) As String
        If ID Is Nothing Then Return ""
        If label Is Nothing Then label = ""
        Dim btn As New clsJQuery.jqButton(ID, label, PageName, SubmitForm)
        Return btn.Build
    End Function
    ''' <summary>
    ''' A null or blank ID yields "". A Size below 1 becomes 4. The label is prepended directly,
    ''' with no separator, only when it is not blank.
    ''' </summary>
    Private Function FormTextBox(ByVal Label As String, ByVal ID As String, ByVal DefaultValue As String, ByVal Size As Short, ByVal PageName As String, Optional SubmitForm As Boolean = False) As String
        If Label Is Nothing Then Label = ""
        If ID Is Nothing Then Return ""
        If String.IsNullOrEmpty(ID.Trim) Then Return ""
        If DefaultValue Is Nothing Then DefaultValue = ""
        If Size < 1 Then Size = 4
        Dim tb As New clsJQuery.jqTextBox(ID, "text", DefaultValue, PageName, CInt(Size), SubmitForm)
        If String.IsNullOrEmpty(Label.Trim) Then
            Return tb.Build
        Else
            Return Label & tb.Build
        End If
    End Function

    ''' <summary>
    ''' Returns a plain message instead of markup when either argument is null.
    ''' </summary>
    Friend Function ZWave_Settings(ByRef zNet As clsZWNetwork_V3dot0, ByRef zd As clsZWaveDevice, ByVal PageName As String) As String
        Dim stb As New StringBuilder
        If zNet Is Nothing Then Return "Z-Wave Network is NOTHING"
        If zd Is Nothing Then Return "No Z-Wave device provided."

        ' Both location labels are refreshed from the INI on every call, trimmed, with Room and
        ' Floor as fallbacks, before the main settings markup is built.
        gLocLabel = hs.GetINISetting("Settings", "gLocLabel", "Room", "").Trim
        gLocLabel2 = hs.GetINISetting("Settings", "gLocLabel2", "Floor", "").Trim

        stb.Append(ZWave_Settings_MAIN(zd, zNet, False, PageName))
        Return stb.ToString
    End Function
    Friend Function ZWave_FirmwareUpdate(ByRef zNet As clsZWNetwork_V3dot0, ByRef zd As clsZWaveDevice, ByVal PageName As String) As String
        Dim stb As New StringBuilder
        If zNet Is Nothing Then Return "Z-Wave Network is NOTHING"
        If zd Is Nothing Then Return "No Z-Wave device provided."

        ' The callee takes the device first and the network second, the reverse of this wrapper's
        ' order.
        stb.Append(ConfigDevice_FirmwareUpdate(zd, zNet, PageName))

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Returns "" with no table when the device or its root is missing. Otherwise it always opens
    ''' and closes one table. Each row spans six cells, split as 3+1+2 or as a single cell of 6.
    ''' </summary>
    Friend Function ConfigDevice_FirmwareUpdate(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal PageName As String) As String
        Dim stb As New StringBuilder
        If zd Is Nothing Then Return ""
        If zd.ZWRoot Is Nothing Then Return ""

        stb.Append(Web_UI_Util.HTML_StartTable())

        Dim hecFirmware As String = ""
        Dim strMFG As String = ""
        Dim crc16 As UInt16
        Dim filecrc As Short = 0
        Dim key As String = ""

        ' Key has the form HomeID_NodeID, for example a node 5 on some home gives "<homeid>_5".
        key = zd.ZWRoot.HomeID & "_" & zd.Node_ID.ToString

        hecFirmware = Util.GetINISetting("Firmware_Update", key, "").Trim
        hecFirmware = zd.Firmware_File
        ' The firmware report is requested from the device only when there is no cached report of
        ' more than 5 bytes, so later page loads reuse the stored bytes.
        If zd.Firmware_Report IsNot Nothing AndAlso zd.Firmware_Report.Length > 5 Then
            'valid data already received.
        Else
            Try
                Dim data As Byte() = Nothing
                data = zd.API(Nothing).App.FIRMWARE_UPDATE_MD_FIRMWARE_GET(zd)
                ' Replies of 7 bytes or fewer are ignored and leave any existing report untouched.
                If data IsNot Nothing AndAlso data.Length > 7 Then
                    '10 00 06 02 00 EF 00 14 04 04 02 00
                    ReDim zd.Firmware_Report(data.Length - 1)
                    ' The first two reply bytes are dropped. The array is still sized to the full
                    ' reply length, so its last two bytes stay zero. For example, a 12-byte reply
                    ' fills indexes 0 to 9 from reply bytes 2 to 11.
                    Array.Copy(data, 2, zd.Firmware_Report, 0, (data.Length - 2))
                End If
            Catch ex As Exception
                ' A failed request clears the report, which sends the page to the "could NOT be
                ' retrieved" row below.
                zd.Firmware_Report = Nothing
            End Try

        End If
        strMFG = "<b>" & Web_UI_Util.HTML_StartFont("#008000") & vbCrLf
        Dim strFMG2 As String = "</font></b>" & vbCrLf

        ' Report bytes are read as big-endian 16-bit pairs. Bytes 0x01 and 0x2C give 256+44 = 300.
        ' Bytes 0-1 become Firmware_MFG and bytes 2-3 become Firmware_ID.
        If zd.Firmware_Report IsNot Nothing AndAlso zd.Firmware_Report.Length > 5 Then
            crc16 = zd.Firmware_Report(0)
            crc16 = crc16 << 8
            crc16 = crc16 Or zd.Firmware_Report(1)
            zd.Firmware_MFG = crc16
            crc16 = zd.Firmware_Report(2)
            crc16 = crc16 << 8
            crc16 = crc16 Or zd.Firmware_Report(3)
            zd.Firmware_ID = crc16
            crc16 = zd.Firmware_Report(4)
            crc16 = crc16 << 8
            crc16 = crc16 Or zd.Firmware_Report(5)
            ' Bytes 8 and 9 are combined high byte first, so 0x01 and 0x00 give 256 and 0x00 and
            ' 0x20 give 32. A size of zero means the default fragment size of 40 is used.
            Dim fragsize As UInt16 = 0
            ' A report of 9 bytes or fewer has no size field, so fragsize stays 0 and the default
            ' applies.
            If zd.Firmware_Report.Length > 9 Then
                fragsize = zd.Firmware_Report(8)
                fragsize = fragsize << 8
                fragsize = fragsize Or zd.Firmware_Report(9)
            End If
            If fragsize = 0 Then
                fragsize = 40
            End If
            zd.Firmware_Max_Frag_Size = fragsize

            stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 6, Web_UI_Util.HTML_Align.LEFT, False, 0) & vbCrLf)

            stb.Append("<b>" & vbCrLf)
            stb.Append("Current Firmware:" & Web_UI_Util.AddNBSP(2))
            stb.Append("</b>" & vbCrLf)
            ' The manufacturer shown comes from the root node's Manufacturer_ID, not from the
            ' Firmware_MFG just parsed.
            stb.Append("Manufacturer = " & strMFG & ZWave_Company.ZW_Company.NameShort(zd.ZWRoot.Manufacturer_ID, Nothing, Nothing) & strFMG2)
            stb.Append("      ")
            stb.Append("Version: " & zd.ZWRoot.Node_Version_Info._AppString.ToString)
            stb.Append("</td>" & vbCrLf)

            stb.Append("</tr>" & vbCrLf & vbCrLf)


            If hecFirmware Is Nothing Then hecFirmware = ""
            Dim fileupload As New clsJQuery.jqFileUploader("uploader", PageName)
            fileupload.toolTip = "Upload firmware file"
            fileupload.values.Add("uploadfile", "true")
            ' For this one manufacturer, product and type combination, only .hec files are
            ' offered. All other devices accept four extensions.
            If zd.ZWRoot.Manufacturer_ID = 12 And (zd.ZWRoot.Manufacturer_Prod_ID = 12339 Or zd.ZWRoot.Manufacturer_Prod_ID = 12340) And zd.ZWRoot.Manufacturer_Prod_Type = 17479 Then
                fileupload.AddExtension("*.hec")
            Else
                fileupload.AddExtension("*.hex")
                fileupload.AddExtension("*.hec")
                fileupload.AddExtension("*.otz")
                fileupload.AddExtension("*.gbl")
            End If
            ' The browser picker accepts any type. The extension list is applied separately by the
            ' uploader.
            fileupload.acceptFiles = "*/*"

            fileupload.label = "Select File"
            ' These values are posted with the upload so the handler can identify the device by
            ' dvRef and route the file to this plugin as a firmware file.
            fileupload.values.Add("ref", zd.dvRef.ToString)
            fileupload.values.Add("plugin", "Z-Wave")
            fileupload.values.Add("action", "pluginpost")
            fileupload.values.Add("firmwarefile", "true")
            ' If no firmware file has been chosen yet, only the upload prompt and picker are
            ' shown.
            If String.IsNullOrEmpty(hecFirmware.Trim) Then
                stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False, 0))
                stb.Append("Click the button to upload a .gbl, .hex, .otz, or .hec firmware file provided by the manufacturer, to be uploaded to the device.<br>")
                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("</td>" & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True, 0))
                stb.Append(fileupload.Build & vbCrLf)
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, True, 0))

                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            Else

                Dim failstatus As String = ZWave_Utils.Firmware_Update_Status_Text(zd.Firmware_Status)
                Dim completsionstatus As String = ZWave_Utils.Firmware_Update_Completion_Status_Text(zd.Firmware_Completion_Status)
                ' Status text that contains "error" or "invalid", in any case, is shown bold red.
                ' Any other non-blank status is shown in dark blue.
                If failstatus IsNot Nothing AndAlso Not String.IsNullOrEmpty(failstatus.Trim) Then
                    If failstatus.Trim.ToLower.Contains("error") Or failstatus.Trim.ToLower.Contains("invalid") Then
                        failstatus = Web_UI_Util.HTML_StartFont("#FF0000") & "<b>" & failstatus & "</b></font>"
                    Else
                        failstatus = Web_UI_Util.HTML_StartFont("#000080") & failstatus & "</font>"
                    End If
                End If

                '10 00 01 0C 00 EF 00 14 04 04 05 01 00 0C 5F 04
                If zd.Firmware_Record_Sent > 0 Then
                    ' Once records have been sent, an aborted transfer offers Resume and Cancel. A
                    ' running transfer shows progress with Abort and Cancel instead.
                    If zd.Firmware_Abort Then
                        stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False, 0))
                        If failstatus IsNot Nothing AndAlso Not String.IsNullOrEmpty(failstatus.Trim) Then

                            stb.Append("Firmware Update Status: ")
                            stb.Append(failstatus)
                            stb.Append("<br>" & vbCrLf)
                        End If
                        stb.Append("Click the button to choose a DIFFERENT firmware file provided by the manufacturer, to be uploaded to the device.<br>")
                        stb.Append("To start the transfer, press the button on the unit, then press Start.")
                        stb.Append(Web_UI_Util.AddNBSP(1))
                        stb.Append("The current file is: " & Web_UI_Util.HTML_StartFont("#008000") & Util.FixPath(hecFirmware) & "</font>" & vbCrLf)
                        stb.Append("</td>" & vbCrLf)

                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True, 0))
                        stb.Append(fileupload.Build & vbCrLf)
                        stb.Append("</td>" & vbCrLf)
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, True, 0))

                        Dim btn As clsJQuery.jqButton = Nothing
                        ' These buttons post to PageName, while the Abort, Cancel and Start
                        ' buttons in the other branches post to DeviceUtility.
                        btn = New clsJQuery.jqButton("FirmwareResume", "Resume", PageName, True)
                        btn.toolTip = "Click this button to resume the firmware download already in progress."
                        stb.Append(btn.Build)
                        btn = New clsJQuery.jqButton("FirmwareCancel", "Cancel", PageName, True)
                        btn.toolTip = "Click this button to cancel and reset the firmware download."
                        stb.Append(btn.Build)
                        stb.Append(Web_UI_Util.AddHidden("FirmRef", zd.dvRef.ToString))
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf & vbCrLf)
                    Else
                        stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False, 0))
                        If failstatus IsNot Nothing AndAlso Not String.IsNullOrEmpty(failstatus.Trim) Then
                            stb.Append("Firmware Update Status: ")
                            ' While the device reports Requires_authentication, the page shows
                            ' "Receiving..." instead of the status text.
                            If zd.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication Then
                                stb.Append("Receiving...")
                            Else
                                stb.Append(failstatus)
                            End If
                            ' The count is shown against the total length of the loaded image, for
                            ' example "Count: 4000 of 65536".
                            If zd.Firmware_Byte_Count > 0 Then stb.Append(" Count: " & zd.Firmware_Byte_Count.ToString & " of " & zd.FIRMWARE_UPDATE.Length)
                            stb.Append("<br>" & vbCrLf)
                            stb.Append("Firmware Completion Status: ")
                            stb.Append(completsionstatus)
                            stb.Append("<br>" & vbCrLf)
                            ' Any of the three success states leads to a version display.
                            If zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_device_restarting Or zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion Or zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_restart_required Then

                                ' The state is rewritten to DoneUpdatingVersion before the wait,
                                ' so only the first page render after success sleeps and
                                ' re-queries the version. Later renders just show the version
                                ' already stored in vst.
                                If Not zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion Then
                                    zd.Firmware_Completion_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion
                                    ' Blocks the page request for the configured seconds, for
                                    ' example 30 gives 30000 ms, so the device has time to restart
                                    ' before its version is read.
                                    Threading.Thread.Sleep(zd.Firmware_Update_Wait_Time_Secs * 1000)
                                    vst = zd.API(Nothing).App.VERSION_VERSION_GET(zd.Node_ID, False)
                                End If


                                If vst IsNot Nothing Then
                                    stb.Append("Version: " & vst._AppString.ToString)
                                End If
                                stb.Append("<br>" & vbCrLf)

                            End If
                        End If
                        stb.Append("The firmware file is: " & Web_UI_Util.HTML_StartFont("#008000") & IO.Path.GetFileName(Util.FixPath(hecFirmware)) & "</font>" & vbCrLf)
                        stb.Append("</td>" & vbCrLf)
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, False, 0))
                        stb.Append(Web_UI_Util.AddNBSP(1))
                        stb.Append("</td>" & vbCrLf)

                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, False, 0))
                        Dim btn As clsJQuery.jqButton = Nothing
                        btn = New clsJQuery.jqButton("FirmwareAbort", "Abort", "DeviceUtility", True)
                        btn.toolTip = "Click this button to ABORT the firmware download that is waiting to start."
                        stb.Append(btn.Build)
                        btn = New clsJQuery.jqButton("FirmwareCancel", "Cancel", "DeviceUtility", True)
                        btn.toolTip = "Click this button to cancel and reset the firmware download."
                        stb.Append(btn.Build)
                        stb.Append(Web_UI_Util.AddHidden("FirmRef", zd.dvRef.ToString))
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf & vbCrLf)
                    End If
                Else

                    ' With no records sent yet, the chosen file is loaded here on every render.
                    ' Its CRC is computed, and Start is shown only if the image reads correctly.
                    stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT, False, 0))
                    If failstatus IsNot Nothing AndAlso Not String.IsNullOrEmpty(failstatus.Trim) Then
                        stb.Append("Firmware Update Status: ")

                        stb.Append(clsPageBuilder.DivStart("firmwareupdatestatus", ""))

                        stb.Append(failstatus)

                        stb.Append(clsPageBuilder.DivEnd)
                        stb.Append("<br>" & vbCrLf)
                    End If
                    stb.Append("Click the button to choose a DIFFERENT firmware file provided by the manufacturer, to be uploaded to the device.<br>")
                    stb.Append("To start the transfer, press the button on the unit, then press Start.")
                    stb.Append(Web_UI_Util.AddNBSP(1))
                    stb.Append("The current file is: " & Web_UI_Util.HTML_StartFont("#008000") & IO.Path.GetFileName(Util.FixPath(hecFirmware)) & "</font>" & vbCrLf)
                    stb.Append("<br>" & vbCrLf & vbCrLf)
                    Dim updatefile_read_ok As Boolean = False
                    If IO.File.Exists(Util.FixPath(hecFirmware.Trim)) Then
                        Dim errmsg As String = ""

                        Try
                            ' The extension decides the parser. A .hec file is decrypted and then
                            ' parsed as Intel hex text. A .gbl file is taken as raw bytes.
                            ' Anything else is parsed as an Intel hex file. For hex data, gaps are
                            ' filled with 0xFF.
                            If hecFirmware.Trim.ToLower.EndsWith(".hec") Then
                                ' errmsg records which branch was running, so a failure message
                                ' shows 1, 2 or 3.
                                errmsg = "1"
                                Dim data As String = IO.File.ReadAllText(Util.FixPath(hecFirmware.Trim))
                                data = CryptoAPI.DecryptData(data, Util.s1 & Util.s2 & Util.s3 & Util.s4 & Util.s5 & Util.s6 & Util.s7 & Util.s8 & Util.s9, "", "")
                                Dim ch As SortedList(Of Int16, List(Of Byte)) = Zensys.Utils.Util.ReadIntelHexData(data, CByte(&HFF))
                                zd.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(ch, &HFF)
                            ElseIf hecFirmware.Trim.ToLower.EndsWith(".gbl") Then
                                errmsg = "3"
                                zd.FIRMWARE_UPDATE = System.IO.File.ReadAllBytes(Util.FixPath(hecFirmware.Trim))
                            Else
                                errmsg = "2"
                                Dim ch As SortedList(Of Int16, List(Of Byte)) = Zensys.Utils.Util.ReadIntelHexFile(Util.FixPath(hecFirmware.Trim), CByte(&HFF))
                                zd.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(ch, &HFF)
                            End If
                            ' The CRC covers the whole image in byte order. It is kept in filecrc
                            ' until the length check below decides whether it is stored.
                            filecrc = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(zd.FIRMWARE_UPDATE))
                        Catch ex As Exception
                            ' On any read or parse failure the image is cleared, so the length
                            ' check below resets Firmware_CRC to 0.
                            zd.FIRMWARE_UPDATE = Nothing
                            stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                            stb.Append("Error reading firmware file: " & ex.Message & " Error #: " & errmsg)
                            stb.Append("</b></font>")
                        End Try

                        ' An image of 200 bytes or fewer counts as unreadable. The CRC is cleared
                        ' and the Start button is not shown.
                        If zd.FIRMWARE_UPDATE IsNot Nothing AndAlso zd.FIRMWARE_UPDATE.Length > 200 Then
                            zd.Firmware_CRC = filecrc
                            updatefile_read_ok = True
                        Else
                            zd.Firmware_CRC = 0
                        End If
                        stb.Append("<br>" & vbCrLf)
                    Else
                        ' A missing file also resets the stored CRC, so no stale checksum remains
                        ' from an earlier file.
                        zd.Firmware_CRC = 0
                        stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                        stb.Append("The file was not found and the update cannot proceed.")
                        stb.Append("</b></font>")
                    End If

                    stb.Append("</td>" & vbCrLf)

                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT, True, 0))
                    stb.Append(fileupload.Build & vbCrLf)
                    stb.Append("</td>" & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, True, 0))
                    ' The file's existence is tested again. Start appears only when the image was
                    ' also read and is longer than 200 bytes.
                    If IO.File.Exists(Util.FixPath(hecFirmware.Trim)) AndAlso updatefile_read_ok Then

                        Dim btn As clsJQuery.jqButton = Nothing
                        btn = New clsJQuery.jqButton("FirmwareStart", "Start", "DeviceUtility", True)
                        btn.toolTip = "Click this button to verify the checksum with the device and start the update. Press the button on the unit first."
                        stb.Append(btn.Build)
                        stb.Append(Web_UI_Util.AddHidden("FirmRef", zd.dvRef.ToString))
                    End If
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)

                End If
            End If
        Else
            stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 6, Web_UI_Util.HTML_Align.LEFT, False, 0) & vbCrLf)
            stb.Append("<b>" & Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
            stb.Append("Firmware version information could NOT be retrieved. Please make sure the device is communicating and refresh this page.")
            stb.Append("</font></b>" & vbCrLf)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        ' Reached by every branch, so the table opened at the start of the method is always
        ' closed.
        stb.Append("</table>" & vbCrLf & vbCrLf)

        Return stb.ToString
    End Function

End Class
End Namespace
