Imports System.Timers
Imports HomeSeerAPI
Imports HSCF.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.ScsServices.Client
Imports Scheduler
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports vbLib = Microsoft.VisualBasic

Namespace HSPI_ZWave

    Partial Public Class HSPI
        Inherits HSCF.Communication.ScsServices.Service.ScsService
        Implements IPlugInAPI

        ''' <summary>
        ''' ConfigDevicePost handles each form post from the device configuration page for device
        ''' ref and decides what the host does next. It reads the parsed form in several passes: a
        ''' cancel check, then a pass that sets flags and handles firmware and poll-change keys,
        ''' then a pass for node, network, poll-rate and interface options, then slider open and
        ''' close handling. A dispatcher at Call_ConfigDeviceFunction then runs or polls a long
        ''' operation. Class fields such as ConfigDeviceFunction, zdFunction, SpinnerSpinning and
        ''' the panel Displayed flags carry state between calls, so a CallbackTimer return relies on
        ''' the next call finding that state unchanged.
        ''' </summary>
        Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost

            ' dvID is the reference parsed from an "id" value of the form Ref_<number>. It is
            ' compared with ref so that a post made for another device is refused.
            Dim dvID As Integer
            ' Temp_ref holds the form's "ref" field. It is -1 if the field does not parse and 0 if
            ' it is absent. It gates adding a poll change, the node-function buttons and the
            ' firmware status check at the end.
            Dim Temp_ref As Integer
            Dim id As String = ""
            Dim value As String = ""
            ' SuccessLight marks that a Ref_ id has already been checked, so only the first one in
            ' the post is compared with ref. SuccessBattery is set by any battery_ok_ key and
            ' later opens the settings panel, the same as a node_settings_slider tab_open.
            Dim SuccessLight As Boolean = False
            Dim SuccessBattery As Boolean = False
            Dim SuccessFirmware As Boolean = False

            ' ParseQueryString URL-decodes the body into a NameValueCollection. Repeated keys are
            ' merged into one comma-joined value. A segment with no "=" is stored under a Nothing
            ' key, which is why each loop below maps a Nothing id to "" and skips it.
            Dim postData = HttpUtility.ParseQueryString(data)
            Dim AddPollChange As Boolean = False
            Dim RemovePollChange_ID As Integer = -1
            ' NewPoll_ChangeAt stays Nothing (Date.MinValue) unless New_ChangeAt parses, and the
            ' add step below only runs when it holds a real date. NewPoll_ChangeTo is a number of
            ' seconds and stays 0 when New_ChangeTo is missing or unparsable.
            Dim NewPoll_ChangeAt As Date = Nothing
            Dim NewPoll_ChangeTo As Integer = Nothing
            Dim RemovePollChange As Boolean = False
            Dim AuditStarted As Boolean = False
            ' Almost every branch reuses zdDestination for the device it looks up. At the end it
            ' also serves as a signal: if nothing in this request resolved a device, the closing
            ' firmware status check runs.
            Dim zdDestination As clsZWaveDevice = Nothing
            Dim zdNetwork As clsZWNetwork_V3dot0 = Nothing
            Dim GetAssocStarted As Boolean = False

            Try
                ' First pass. A cancel must win over everything else in the post, so it is checked
                ' before any state is changed. The only other key read here is battery_ok_<n>.
                For i As Integer = 0 To postData.Count - 1

                    id = postData.GetKey(i)
                    value = postData(id).Trim

                    If id Is Nothing Then id = ""
                    If String.IsNullOrEmpty(id.Trim) Then Continue For
                    If value Is Nothing Then value = ""

                    If id.Trim.ToLower() = "id" Then
                        ' Any "id" value ending in _cancel, in any case, ends the dialog with
                        ' DoneAndCancel. Examples are "Ref_57_cancel" and "Ref_57_CANCEL".
                        ' FunctionMessage is cleared on the way out.
                        If value.Trim.ToLower().EndsWith("_cancel") Then
                            FunctionMessage = ""
                            Return Enums.ConfigDevicePostReturn.DoneAndCancel
                        End If
                    End If

                    Try
                        ' "battery_ok_" is 11 characters long, so Substring(11) yields the suffix:
                        ' "battery_ok_42" gives 42. A non-numeric suffix falls back to 0.
                        If id.StartsWith("battery_ok_") = True Then
                            SuccessBattery = True
                            Dim TempRef As Integer
                            Try
                                TempRef = Convert.ToInt32(id.Substring(11))
                            Catch ex As Exception
                                TempRef = 0
                            End Try
                        End If
                    Catch ex As Exception
                        Util.LogError("Exception in Z-Wave ConfigDevicePost(Battery Device OK): " & ex.Message, Nothing, "")
                        ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Battery Device OK): " & ex.Message
                    End Try
                Next

                ' SPIF is the interface re-assignment started in the RemoteInterface_ branch
                ' below. While OptionsSpinnerSpinning is set, each callback only checks whether
                ' SPIF has finished. If it is still running, the method returns CallbackTimer so
                ' the host calls again. Once finished, it reports the outcome, clears SPIF and
                ' returns CallbackOnce, and no other key in that post is processed.
                If SPIF IsNot Nothing Then
                    If OptionsSpinnerSpinning Then
                        If SPIF.Running Then
                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                        Else
                            OptionsSpinnerSpinning = False
                            If SPIF.Result Then
                                ConfigDeviceMessage = "Remote Interface Re-Assignment Completed Successfully."
                            Else
                                ConfigDeviceMessage = "The remote interface re-assignment did not complete successfully."
                            End If
                            SPIF = Nothing
                            ReturnTo(CDReturnTo.Tabs)
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        End If
                    End If
                End If

                ' This line is reached when no re-assignment is being watched, so the options
                ' spinner is turned off. A stale True while SPIF is set would make the next post
                ' return early above.
                OptionsSpinnerSpinning = False

                ' When a function such as an audit, rescan or optimise is already chosen, form
                ' parsing is skipped and control jumps straight to the dispatcher, which starts or
                ' polls it. FirmwareUpdate is excluded because its resume, abort and start buttons
                ' are parsed in the next pass and must reach the firmware fields first.
                If zdFunction IsNot Nothing AndAlso ConfigDeviceFunction <> eConfigDeviceFunction.Nada AndAlso ConfigDeviceFunction <> eConfigDeviceFunction.FirmwareUpdate Then
                    'We have just called one of the functions, or we are waiting for it to do something
                    GoTo Call_ConfigDeviceFunction
                End If
            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(Cancel check and Function): " & ex.Message, Nothing, "")
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost (Cancel check and Function): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            Try
                ' Second pass. It sets flags for later steps (associations, audit-style buttons,
                ' poll changes) and acts on firmware keys at once. Keys are handled in the order
                ' they appear in the post, and a FirmwareStart return ends the loop early.
                For i As Integer = 0 To postData.Count - 1

                    id = postData.GetKey(i)
                    value = postData(id).Trim

                    If id Is Nothing Then id = ""
                    If String.IsNullOrEmpty(id.Trim) Then Continue For
                    ' getassoc_ keys and zwave_destination only raise GetAssocStarted. The whole
                    ' post is later forwarded to the associations handler, which reads those
                    ' fields itself.
                    If id.Trim.ToLower.StartsWith("getassoc_") Then
                        GetAssocStarted = True
                    ElseIf id = "zwave_destination" Then
                        GetAssocStarted = True
                    ElseIf (id.Trim.ToLower = "ref") Then
                        Try
                            ' A value that does not parse becomes -1, so it never equals ref in
                            ' the Temp_ref = ref tests below.
                            Temp_ref = Convert.ToInt32(value.Trim)
                        Catch
                            Temp_ref = -1
                        End Try
                    ElseIf (id.Trim.ToLower = "firmwarefile") Then
                        ' The upload arrives in two fields. uploader_temp_file is the path where
                        ' the bytes were saved, and uploader_original_file is the name of the file
                        ' the user picked.
                        Dim tempfile As String = postData("uploader_temp_file")
                        ' An upload is taken only from the temp folder; a file named anywhere else stays where it is.
                        If File.Exists(tempfile) AndAlso Path.GetFullPath(tempfile).StartsWith(Path.GetTempPath(), StringComparison.OrdinalIgnoreCase) Then
                            Dim tempfile2 As String = postData("uploader_original_file")
                            ' Path.GetFileName keeps only the last path segment, so
                            ' "C:\fw\lock.otz" becomes "lock.otz". With "." and ".." also
                            ' rejected, the renamed file stays in the temp file's folder. A
                            ' Nothing name compares equal to "" in Visual Basic, so it is skipped
                            ' too.
                            If tempfile2 IsNot Nothing Then tempfile2 = Path.GetFileName(tempfile2)
                            If tempfile2 <> "" AndAlso tempfile2 <> "." AndAlso tempfile2 <> ".." Then
                                Dim tempfiledir As String = System.IO.Path.GetDirectoryName(tempfile)
                                Dim tempfilenew As String = Path.Combine(tempfiledir, tempfile2)
                                ' File.Move fails if the target already exists, so an earlier
                                ' upload with the same name is deleted first and the new upload
                                ' replaces it.
                                If File.Exists(tempfilenew) Then
                                    File.Delete(tempfilenew)
                                End If
                                File.Move(tempfile, tempfilenew)
                                ' The file is attached only if no earlier key in this post has
                                ' already picked a device. The device comes from the form's "ref"
                                ' field; a bad ref leaves the file renamed but not attached to any
                                ' device.
                                If zdDestination Is Nothing Then
                                    Try
                                        zdDestination = DM.Device_Get(Convert.ToInt32(postData("ref")))
                                    Catch ex As Exception
                                        zdDestination = Nothing
                                    End Try
                                    If zdDestination IsNot Nothing Then zdDestination.Firmware_File = tempfilenew
                                End If
                            End If
                        End If
                    ElseIf (id.Trim.ToLower = "id") Then
                        ' Only the first Ref_ id is checked. "Ref_123" splits on "_" into
                        ' {"Ref","123"}, giving dvID 123. A value that does not parse leaves dvID
                        ' at 0, and no check is made.
                        If value.StartsWith("Ref_") AndAlso (SuccessLight = False) Then
                            Try
                                Dim tempid() As String = vbLib.Split(value, "_")
                                If tempid IsNot Nothing AndAlso tempid.Length > 1 Then
                                    dvID = Convert.ToInt32(tempid(1).Trim)
                                End If
                            Catch
                                dvID = 0
                            End Try
                            If dvID > 0 Then
                                SuccessLight = True
                                ' A mismatch means the post came from the page for a different
                                ' device than the one the host named. The request stops before any
                                ' option is applied.
                                If dvID <> ref Then
                                    ConfigDeviceMessage = "Received data from Config Device for device with reference " & dvID.ToString & " but HomeSeer indicated this is for " & ref.ToString & ". Cannot continue."
                                    ReturnTo(CDReturnTo.Options)
                                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                                End If
                            End If
                        Else
                            'redirected from SPIF
                            Dim tempref As Integer = 0
                            Try
                                ' Any other "id" value is a firmware page button. Its target
                                ' device comes from the FirmRef field rather than from ref. A
                                ' missing or bad FirmRef gives -1, and the button is ignored.
                                tempref = Convert.ToInt32(postData("FirmRef"))
                            Catch
                                tempref = -1
                            End Try
                            If tempref > 0 Then
                                zdDestination = Nothing
                                Try
                                    zdDestination = DM.Device_Get(tempref)
                                Catch
                                    zdDestination = Nothing
                                End Try
                                If zdDestination IsNot Nothing Then
                                    Select Case (value.Trim)
                                        ' FirmwareResume clears the abort flag and marks an update
                                        ' as in progress.
                                        Case "FirmwareResume"
                                            zdDestination.Firmware_Abort = False
                                            FirmwareUpdateInProgress = True
                                        Case "FirmwareCancel"
                                            ' FirmwareCancel deletes the Firmware_Update INI entry
                                            ' keyed by home ID and node ID, for example
                                            ' "<HomeID>_12" for node 12. It then puts each
                                            ' firmware field back to its idle value, so a later
                                            ' FirmwareStart begins from scratch.
                                            Dim key As String = ""
                                            key = zdDestination.ZWRoot.HomeID & "_" & zdDestination.Node_ID.ToString
                                            Util.SaveINISetting("Firmware_Update", key, "", "")
                                            zdDestination.Firmware_ID = 0
                                            zdDestination.Firmware_CRC = 0
                                            zdDestination.Firmware_Abort = False
                                            zdDestination.Firmware_Record_Sent = 0
                                            zdDestination.Firmware_Report = Nothing
                                            zdDestination.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                            zdDestination.FIRMWARE_UPDATE = Nothing
                                            FirmwareUpdateInProgress = False
                                        Case "FirmwareAbort"
                                            ' FirmwareAbort only raises Firmware_Abort. The rest
                                            ' of the transfer state is kept, so FirmwareResume can
                                            ' clear the flag again.
                                            zdDestination.Firmware_Abort = True
                                            FirmwareUpdateInProgress = False
                                        Case "FirmwareStart"
                                            ' FirmwareStart needs a CRC from an earlier step. With
                                            ' Firmware_CRC at 0, the status is only reset to
                                            ' Uninitialized and nothing is sent.
                                            zdDestination.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                            If zdDestination.Firmware_CRC <> 0 Then
                                                Dim MyMFGID As Byte() = New Byte(1) {0, 0}
                                                Dim MyFirmwareID As Byte() = New Byte(1) {0, 0}
                                                Dim MyCRC As Byte() = New Byte(1) {0, 0}
                                                Try
                                                    Dim TempManuf() As Byte
                                                    ' The request carries three 2-byte fields. When
                                                    ' Firmware_MFG is 30, that value is used as the
                                                    ' manufacturer ID; otherwise the root device's
                                                    ' Manufacturer_ID is used.
                                                    If zdDestination.Firmware_MFG = 30 Then
                                                        TempManuf = BitConverter.GetBytes(30)
                                                    Else
                                                        TempManuf = BitConverter.GetBytes(zdDestination.ZWRoot.Manufacturer_ID)
                                                    End If
                                                    If TempManuf IsNot Nothing AndAlso TempManuf.Length > 1 Then
                                                        ' On a little-endian host, BitConverter.GetBytes
                                                        ' returns the least significant byte first. Taking
                                                        ' bytes 1 and then 0 therefore puts the manufacturer
                                                        ' ID's high byte first: 0x0086 gives
                                                        ' {0x86,0x00,...}, and MyMFGID becomes {0x00,0x86}.
                                                        MyMFGID(0) = TempManuf(1)
                                                        MyMFGID(1) = TempManuf(0)
                                                        ' The firmware ID and CRC are split with the masks
                                                        ' 255 (0x00FF) and 65280 (0xFF00), which keeps each
                                                        ' part in byte range for Convert.ToByte. Unlike the
                                                        ' manufacturer ID, they are stored low byte first:
                                                        ' Firmware_ID 0x1234 gives MyFirmwareID {0x34,0x12}.
                                                        MyFirmwareID(0) = Convert.ToByte(zdDestination.Firmware_ID And 255)
                                                        MyFirmwareID(1) = Convert.ToByte((zdDestination.Firmware_ID And 65280) >> 8)
                                                        If zdDestination.Firmware_CRC <> 0 Then
                                                            MyCRC(0) = Convert.ToByte(zdDestination.Firmware_CRC And 255)
                                                            MyCRC(1) = Convert.ToByte((zdDestination.Firmware_CRC And 65280) >> 8)
                                                            ' The status is moved off Uninitialized before the
                                                            ' request goes out. That way, the status check at
                                                            ' the end of later callbacks sees an update under
                                                            ' way and keeps returning CallbackTimer.
                                                            zdDestination.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication
                                                            zdDestination.API(Nothing).App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_GET(zdDestination,
                                                                                                                                MyMFGID,
                                                                                                                                MyFirmwareID,
                                                                                                                                MyCRC)
                                                            ' The byte count restarts at 0 for the new transfer.
                                                            ' Returning CallbackTimer at once leaves the rest of
                                                            ' this post's keys unprocessed.
                                                            zdDestination.Firmware_Byte_Count = 0
                                                            FirmwareUpdateInProgress = True
                                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Firmware Start): " & ex.Message, Nothing, "")
                                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Firmware Start): " & ex.Message
                                                    ' On failure the status goes back to Uninitialized
                                                    ' and FirmwareUpdateInProgress is cleared, so the
                                                    ' closing checks stop treating the update as
                                                    ' running.
                                                    zdDestination.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                                    FirmwareUpdateInProgress = False
                                                End Try
                                            End If
                                    End Select
                                End If
                            End If
                        End If
                    ElseIf (id.Trim = "New_ChangeTo") Then
                        Try
                            Dim mytimespan As TimeSpan
                            ' TimeSpan.TryParse reads text in "hh:mm:ss" form, so "00:05:00"
                            ' becomes 300 seconds. A bare number such as "5" is read as days,
                            ' giving 432000. An unparsable value leaves NewPoll_ChangeTo at 0.
                            If TimeSpan.TryParse(value.Trim, mytimespan) Then
                                NewPoll_ChangeTo = Convert.ToInt32(mytimespan.TotalSeconds)
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf (id.Trim = "New_ChangeAt") Then
                        Try
                            ' TryParse writes its result straight into NewPoll_ChangeAt. On
                            ' failure the field is forced back to Nothing, so the add step below
                            ' is skipped.
                            If DateTime.TryParse(value.Trim(), NewPoll_ChangeAt) = False Then
                                NewPoll_ChangeAt = Nothing
                            End If
                        Catch ex As Exception
                            NewPoll_ChangeAt = Nothing
                        End Try
                    ElseIf (id.Trim = "PCAdd") Then
                        ' PCAdd only sets a flag. The change is built after all keys are read,
                        ' because New_ChangeAt and New_ChangeTo may come later in the post.
                        AddPollChange = True
                    ElseIf (id.Trim = "PCAddNew") Then
                        ' PCAddNew sets the class field ShowAddNewPollRate directly; nothing else
                        ' in this method reads it.
                        ShowAddNewPollRate = True
                    ElseIf (id.Trim.StartsWith("PCRemove_")) Then
                        Try
                            ' "PCRemove_" is 9 characters long, so Mid from position 10 (1-based)
                            ' takes the index: "PCRemove_2" gives 2. The index counts positions in
                            ' the sorted list of poll changes used by the removal step below.
                            RemovePollChange_ID = Convert.ToInt32(Mid(id, 10))
                        Catch
                            RemovePollChange_ID = -1
                        End Try
                        If RemovePollChange_ID < 0 Then
                            'do nothing
                        Else
                            RemovePollChange = True
                        End If
                    ElseIf id.StartsWith("AuditStart_") Then
                        ' AuditStart_ counts only when its suffix names this device. With ref 123,
                        ' "AuditStart_123" sets AuditRef, which the audit step below requires.
                        If id.EndsWith("_" & ref.ToString) Then
                            AuditStarted = True
                            AuditRef = ref
                        End If
                    ElseIf (id.Trim = "Rescan") Then
                        ' Rescan, Remove, Replace, the optimise buttons and Find_Best_Interface
                        ' also set AuditStarted. That flag skips the option pass and closes the
                        ' settings and associations panels. Which function then runs is decided
                        ' after the dispatcher, from these same keys.
                        AuditStarted = True
                    ElseIf (id.Trim = "Remove") Then
                        AuditStarted = True
                    ElseIf (id.Trim = "Replace") Then
                        AuditStarted = True
                    ElseIf (id.Trim = "ReplaceAbort") Then
                        ' ReplaceAbort acts at once on a replace that is running. While a replace
                        ' is in progress, the dispatcher also looks for this text in the raw post.
                        If RemoveFailedNodeObject IsNot Nothing Then
                            RemoveFailedNodeObject.ReplaceFailedNodeAbort()
                        End If
                    ElseIf (id.Trim = "Optimize_Light") Then
                        AuditStarted = True
                    ElseIf (id.Trim = "Optimize_Regular") Then
                        AuditStarted = True
                    ElseIf (id.Trim = "Optimize_Full") Then
                        AuditStarted = True
                    ElseIf (id.Trim = "Find_Best_Interface") Then
                        AuditStarted = True
                    ElseIf id.Trim.StartsWith("FirmFile_") Then
                        ' "FirmFile_" is 9 characters long, so the rest of the key is the device
                        ' reference. The key's value is the firmware file chosen for that device.
                        zdDestination = Nothing
                        Try
                            zdDestination = DM.Device_Get(Convert.ToInt32(id.Trim.Substring(9)))
                        Catch
                            zdDestination = Nothing
                        End Try
                        If zdDestination IsNot Nothing Then
                            Dim tempfile As String = ""
                            Dim key As String = ""
                            Try
                                ' The chosen file is stored in the Firmware_Update INI section
                                ' under "HomeID_NodeID". The device's firmware state is reset only
                                ' when the file differs from the stored one, so posting the same
                                ' file again keeps a paused transfer intact.
                                key = zdDestination.ZWRoot.HomeID & "_" & zdDestination.Node_ID.ToString
                                tempfile = Util.GetINISetting("Firmware_Update", key, "")
                                If tempfile Is Nothing Then tempfile = ""
                                Util.SaveINISetting("Firmware_Update", key, value, "")
                                If value.Trim <> tempfile.Trim Then
                                    zdDestination.Firmware_ID = 0
                                    zdDestination.Firmware_CRC = 0
                                    zdDestination.Firmware_Abort = False
                                    zdDestination.Firmware_Record_Sent = 0
                                    zdDestination.Firmware_Report = Nothing
                                    zdDestination.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                    zdDestination.FIRMWARE_UPDATE = Nothing
                                End If
                            Catch ex As Exception
                                Util.LogDebug("Exception setting firmware update file for " & Util.DeviceName(zdDestination) & ":=" & ex.Message, Nothing, "")
                            End Try
                        End If
                    ElseIf (id.Trim = "FirmwareID") Then
                        'redirected from SPIF
                        Dim tempref As Integer = 0
                        Try
                            ' FirmwareID comes from the firmware page, with its device given in
                            ' FirmRef. The value is read as hexadecimal, so "1A2B" gives 6699. The
                            ' ID is cleared first and set only when the parse gives a non-zero
                            ' value, so bad input leaves it at 0.
                            tempref = Convert.ToInt32(postData("FirmRef"))
                        Catch ex As Exception
                            tempref = -1
                        End Try
                        If tempref > 0 Then
                            zdDestination = Nothing
                            Try
                                zdDestination = DM.Device_Get(tempref)
                            Catch
                                zdDestination = Nothing
                            End Try
                            If zdDestination IsNot Nothing Then
                                zdDestination.Firmware_Status = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                                zdDestination.Firmware_ID = 0
                                Dim TempID As UShort = 0
                                Try
                                    TempID = Convert.ToUInt16(value.Trim, 16)
                                Catch ex As Exception
                                    TempID = 0
                                End Try
                                If TempID <> 0 Then zdDestination.Firmware_ID = TempID
                            End If
                        End If
                    End If
                Next

            Catch ex As Exception
                ' Any failure in this pass ends the request with ReturnTo(Nowhere) and
                ' CallbackOnce, so no later pass runs on the flags collected so far.
                Util.LogError("Exception in Z-Wave ConfigDevicePost(Pairs and Flags): " & ex.Message, Nothing, "")
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Pairs and Flags): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            ' DeleteAssociations is raised by any del_ key. Like GetAssocStarted, it sends the
            ' whole post to the associations handler below.
            Dim DeleteAssociations As Boolean = False
            'try to run a function door here
            Try
                ' An audit-style button takes over the request. The option keys are ignored, and
                ' the settings and association panels are closed with their refs reset to 0, so
                ' the dispatcher does not route the post to them.
                If AuditStarted = True Then

                    If NodeSettingsDisplayed = True Then
                        NodeSettingsDisplayed = False
                        NodeSettingsRef = 0
                    End If

                    If NodeAssociationsDisplayed = True Then
                        NodeAssociationsDisplayed = False
                        NodeAssocRef = 0
                    End If

                Else

                    ' Third pass: options for this device. The node, network and poll-rate
                    ' branches check that the ref embedded in the key equals ref before changing
                    ' anything, so keys for other devices are ignored.
                    For i As Integer = 0 To postData.Count - 1

                        id = postData.GetKey(i)
                        value = postData(id).Trim

                        If id Is Nothing Then id = ""
                        If String.IsNullOrEmpty(id.Trim) Then Continue For
                        If value Is Nothing Then value = ""

                        If id.StartsWith("del_") Then
                            DeleteAssociations = True
                        End If

                        If id.StartsWith("Opt_NodeID_") Then
                            Try
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""
                                Dim TempRef As Integer
                                Try
                                    ' "Opt_NodeID_" is 11 characters long, so Mid from position 12
                                    ' gives the device ref: "Opt_NodeID_57" gives 57.
                                    TempRef = Convert.ToInt32(Mid(id, 12).Trim)
                                Catch ex As Exception
                                    TempRef = 0
                                End Try
                                If TempRef > 0 Then
                                    If TempRef = ref Then
                                        Dim TempID As Short
                                        Try
                                            ' The new node number must fit in a byte. A value
                                            ' outside 0 to 255, or one that is not a number,
                                            ' becomes -1 and the key is skipped. A value of 0
                                            ' turns the device into a non-node, and values from 1
                                            ' to 255 go through ValidNode.
                                            TempID = Convert.ToByte(value.Trim)
                                        Catch ex As Exception
                                            TempID = -1
                                        End Try
                                        If TempID < 0 Then
                                            Continue For
                                        Else
                                            'Change NodeID
                                            'get zdDestination
                                            Try
                                                zdDestination = DM.Device_Get(TempRef)
                                            Catch
                                                zdDestination = Nothing
                                            End Try
                                            If zdDestination IsNot Nothing Then
                                                If zdDestination.PARENT = False Then
                                                    'I can only set a node number to node from a parent
                                                    ConfigDeviceMessage = "Error: Node number changes cannot be made on child devices."
                                                    ReturnTo(CDReturnTo.Options)
                                                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                                                End If
                                                ' Node 0 detaches the parent from any node but keeps
                                                ' it on its current home ID. The same change is then
                                                ' applied to each associated child device.
                                                If TempID = 0 Then
                                                    'change to non-node
                                                    zdDestination.SetNonNode(zdDestination.HomeIDRaw)
                                                    'now for children
                                                    If zdDestination.HSDV IsNot Nothing Then
                                                        If zdDestination.HSDV.AssociatedDevices_Count(hs) > 0 Then
                                                            Dim zdchild As clsZWaveDevice = Nothing
                                                            For Each childid In zdDestination.HSDV.AssociatedDevices(hs)
                                                                zdchild = DM.Device_Get(childid)
                                                                If zdchild IsNot Nothing Then
                                                                    zdchild.SetNonNode(zdDestination.HomeIDRaw)
                                                                End If
                                                            Next
                                                        End If
                                                    End If

                                                Else

                                                    ' A number rejected by ValidNode is ignored without
                                                    ' a message. On success, the parent's device data is
                                                    ' saved first and then each child is moved to the
                                                    ' same node. The result of a child's SetToNode is
                                                    ' not checked.
                                                    If ValidNode(TempID) Then

                                                        ' If the parent's SetToNode fails, the method
                                                        ' returns at once, before the save and before any
                                                        ' child is changed.
                                                        If zdDestination.SetToNode(zdDestination.HomeIDRaw, Convert.ToByte(TempID)) = False Then
                                                            ConfigDeviceMessage = "Error: Failed to set " & Util.DeviceName(zdDestination) & " to node " & TempID.ToString
                                                            ReturnTo(CDReturnTo.Options)
                                                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                                                        End If
                                                        Dim DeviceZWave As clsZwave = zdDestination?.API(Nothing)?.gZWave
                                                        DeviceZWave.Devices_98_SaveHSDeviceData(zdDestination, False)

                                                        'now for children
                                                        If zdDestination.HSDV IsNot Nothing Then
                                                            If zdDestination.HSDV.AssociatedDevices_Count(hs) > 0 Then
                                                                Dim zdchild As clsZWaveDevice = Nothing
                                                                For Each childid In zdDestination.HSDV.AssociatedDevices(hs)
                                                                    zdchild = DM.Device_Get(childid)
                                                                    If zdchild IsNot Nothing Then
                                                                        zdchild.SetToNode(zdDestination.HomeIDRaw, Convert.ToByte(TempID))
                                                                    End If
                                                                Next
                                                            End If
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(NodeID Change): " & ex.Message, Nothing, "")
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(NodeID Change): " & ex.Message
                                ReturnTo(CDReturnTo.Nowhere)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End Try

                        ElseIf id.StartsWith("Opt_Network_") Then      'Start Networks

                            Try
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""
                                ReturnTo(CDReturnTo.Options)
                                Dim TempRef As Integer
                                Try
                                    ' "Opt_Network_" is 12 characters long, so Mid from position
                                    ' 13 gives the ref. The value is a home ID and is upper-cased
                                    ' before the lookup. An empty value skips the key, and an
                                    ' unknown home ID changes nothing.
                                    TempRef = Convert.ToInt32(Mid(id, 13).Trim)
                                Catch ex As Exception
                                    TempRef = 0
                                End Try
                                If TempRef > 0 Then
                                    If TempRef = ref Then
                                        Try
                                            zdDestination = DM.Device_Get(TempRef)
                                        Catch
                                            zdDestination = Nothing
                                        End Try
                                        If zdDestination IsNot Nothing Then
                                            Dim TempHomeID As String = value.Trim.ToUpper
                                            If String.IsNullOrEmpty(TempHomeID.Trim) Then Continue For
                                            'we have a device and the home ID value
                                            'now for network
                                            Try
                                                zdNetwork = DM.Network_Get_30(TempHomeID)
                                            Catch ex As Exception
                                                zdNetwork = Nothing
                                            End Try
                                            If zdNetwork IsNot Nothing Then
                                                ' The device is moved onto the chosen network as a
                                                ' non-node; it has no node number there.
                                                zdDestination.SetNonNode(zdNetwork.HomeIDRaw)
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Network): " & ex.Message, Nothing, "")
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Network): " & ex.Message
                                ReturnTo(CDReturnTo.Nowhere)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End Try

                        ElseIf id.StartsWith("Opt_PollRate_") Then

                            Try
                                ConfigDeviceMessage = ""
                                FunctionMessage = ""
                                ReturnTo(CDReturnTo.Options)
                                Dim TempRef As Integer
                                Try
                                    ' "Opt_PollRate_" is 13 characters long, so Mid from position
                                    ' 14 gives the ref. The value is read as a TimeSpan, so
                                    ' "00:01:30" sets PollRate to 90 seconds.
                                    TempRef = Convert.ToInt32(Mid(id, 14).Trim)
                                Catch ex As Exception
                                    TempRef = 0
                                End Try
                                If TempRef > 0 Then
                                    If TempRef = ref Then
                                        Try
                                            zdDestination = DM.Device_Get(TempRef)
                                        Catch
                                            zdDestination = Nothing
                                        End Try
                                        If zdDestination IsNot Nothing Then
                                            Try
                                                Dim mytimespan As TimeSpan
                                                If TimeSpan.TryParse(value, mytimespan) Then
                                                    zdDestination.ZWData.PollRate = Convert.ToInt32(mytimespan.TotalSeconds)
                                                    ' The poll counter restarts so the new rate counts
                                                    ' from now, and the device record is saved at once.
                                                    ' An unparsable value leaves everything unchanged.
                                                    zdDestination.ZWData.PollCounter = 0
                                                    DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zdDestination, zdDestination.dvRef)
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Poll Rate): " & ex.Message, Nothing, "")
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Poll Rate): " & ex.Message
                                ReturnTo(CDReturnTo.Nowhere)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End Try

                        ElseIf id.StartsWith("RemoteInterface_") Then

                            Try
                                Dim TempRef As Integer
                                Try
                                    ' "RemoteInterface_" is 16 characters long, so Mid from
                                    ' position 17 gives the ref. Unlike the other option keys,
                                    ' this ref is not compared with ref.
                                    TempRef = Convert.ToInt32(Mid(id, 17))
                                Catch ex As Exception
                                    TempRef = 0
                                End Try
                                'see if I have a device for this reference
                                If TempRef > 0 Then
                                    Try
                                        zdDestination = DM.Device_Get(TempRef)
                                    Catch ex As Exception
                                        zdDestination = Nothing
                                    End Try

                                    If zdDestination IsNot Nothing Then
                                        If zdDestination.ZWRoot IsNot Nothing Then
                                            ' The value "-1" only sets Set_Remote_Interface to
                                            ' True. Any other value is the node number of the
                                            ' interface to use. A value that is not a byte throws,
                                            ' and the catch then also sets Set_Remote_Interface to
                                            ' True.
                                            If value.Trim = "-1" Then
                                                'set to remote interface
                                                zdDestination.ZWRoot.Set_Remote_Interface = True
                                            Else
                                                Try
                                                    Dim RINetwork As clsZWNetwork_V3dot0 = Nothing
                                                    Try
                                                        RINetwork = DM.Network_Get(zdDestination.HomeIDRaw)
                                                    Catch ex As Exception
                                                        RINetwork = Nothing
                                                    End Try
                                                    Dim My_RI_Node As Byte = Convert.ToByte(value.Trim)
                                                    If RINetwork IsNot Nothing Then
                                                        ' The network's indexer holds the current interface
                                                        ' node for each node ID. Only a real change starts a
                                                        ' re-assignment. The new value is stored, SPIF is
                                                        ' started on the network's gZWave, and
                                                        ' OptionsSpinnerSpinning makes the next callbacks
                                                        ' wait for it at the top of this method.
                                                        If My_RI_Node <> RINetwork(zdDestination.Node_ID) Then
                                                            RINetwork(zdDestination.Node_ID) = My_RI_Node
                                                            zdDestination.API(Nothing)
                                                            OptionsSpinnerSpinning = True
                                                            SPIF = New clsSmallProcInterfaceReassign(zdDestination, RINetwork.gZWave)

                                                            SPIF.Start()

                                                            Call ReturnTo(CDReturnTo.Tabs)

                                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                                        Else
                                                            ' Choosing the interface already in use only clears
                                                            ' the remote-interface flag.
                                                            zdDestination.ZWRoot.Set_Remote_Interface = False
                                                        End If
                                                    End If

                                                Catch ex As Exception
                                                    zdDestination.ZWRoot.Set_Remote_Interface = True
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Util.LogError("Exception in Z-Wave ConfigDevicePost(Interface to Use): " & ex.Message, Nothing, "")
                                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Interface to Use): " & ex.Message
                                ReturnTo(CDReturnTo.Nowhere)
                                Return Enums.ConfigDevicePostReturn.CallbackOnce
                            End Try

                        End If
                    Next

                    Try
                        ' A poll change is added only for PCAdd with no removal in the same post,
                        ' when the form's ref matches and New_ChangeAt parsed.
                        If AddPollChange = True And RemovePollChange = False Then
                            If Temp_ref > 0 Then
                                If Temp_ref = ref Then
                                    If NewPoll_ChangeAt <> Nothing Then
                                        ConfigDeviceMessage = ""
                                        FunctionMessage = ""
                                        ReturnTo(CDReturnTo.Options)
                                        Try
                                            zdDestination = DM.Device_Get(ref)
                                        Catch ex As Exception
                                            zdDestination = Nothing
                                        End Try
                                        If zdDestination IsNot Nothing Then
                                            If zdDestination.ZWData IsNot Nothing Then
                                                If zdDestination.ZWData.PollChanges Is Nothing Then
                                                    ' A device with no schedule gets an empty list
                                                    ' first, so the count check below sees 0 and adds
                                                    ' the base entry.
                                                    zdDestination.ZWData.PollChanges = New List(Of Class_NoObfuscation.PollChange)
                                                End If
                                                Dim MyPC As New Class_NoObfuscation.PollChange
                                                Dim myNewPC As Class_NoObfuscation.PollChange
                                                MyPC.ChangeAt = NewPoll_ChangeAt
                                                MyPC.ChangeTo = NewPoll_ChangeTo

                                                'create a new poll change to set it back to the default for the start of the day I and user are adding this change
                                                If zdDestination.ZWData.PollChanges.Count = 0 Then
                                                    ' The base entry keeps the device's current
                                                    ' PollRate, or 0 if none is set, so the schedule has
                                                    ' a rate to return to outside the user's change.
                                                    If zdDestination.ZWData.PollRate > 0 Then
                                                        myNewPC.ChangeTo = zdDestination.ZWData.PollRate
                                                    Else
                                                        myNewPC.ChangeTo = 0
                                                    End If
                                                    ' The base entry goes at 00:00 today, unless the
                                                    ' user's change is itself at 00:00; then it goes at
                                                    ' 12:00 so the two do not share a time. Example:
                                                    ' with PollRate 300 and a change at 18:00 to 60
                                                    ' seconds, the entries are 00:00 → 300 and 18:00 →
                                                    ' 60.
                                                    If MyPC.ChangeAt.Hour = 0 And MyPC.ChangeAt.Minute = 0 Then
                                                        myNewPC.ChangeAt = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 12, 0, 0)
                                                    Else
                                                        myNewPC.ChangeAt = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
                                                    End If
                                                    Class_NoObfuscation.PollChanges_Add(myNewPC, zdDestination.ZWData.PollChanges)
                                                End If

                                                'add the change specified
                                                Class_NoObfuscation.PollChanges_Add(MyPC, zdDestination.ZWData.PollChanges)

                                                Try
                                                    ' If this lookup fails, the previous PollRate is
                                                    ' kept, and the device is saved either way.
                                                    zdDestination.ZWData.PollRate = Class_NoObfuscation.PollChanges_GetCurrent(zdDestination.ZWData.PollChanges, zdDestination.ZWData.PollRate) 'get the current poll rate based on the time of day, which may just have changed with this addition
                                                Catch ex As Exception
                                                End Try

                                                DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zdDestination, zdDestination.dvRef)

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Util.LogError("Exception in Z-Wave ConfigDevicePost(Add Poll Change): " & ex.Message, Nothing, "")
                        ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Add Poll Change): " & ex.Message
                        ReturnTo(CDReturnTo.Nowhere)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    End Try


                    Try
                        ' Removal needs a valid PCRemove_ index into the sorted list from
                        ' PollChanges_GetListSorted, so "PCRemove_0" removes the entry that sorts
                        ' first. An index past the end removes nothing.
                        If RemovePollChange = True AndAlso RemovePollChange_ID > -1 Then
                            ConfigDeviceMessage = ""
                            FunctionMessage = ""
                            ReturnTo(CDReturnTo.Options)
                            Try
                                zdDestination = DM.Device_Get(ref)
                            Catch ex As Exception
                                zdDestination = Nothing
                            End Try
                            If zdDestination IsNot Nothing Then
                                If zdDestination.ZWData IsNot Nothing Then
                                    If zdDestination.ZWData.PollChanges IsNot Nothing Then
                                        Dim MySl As SortedList = Class_NoObfuscation.PollChanges_GetListSorted(zdDestination.ZWData.PollChanges)
                                        If MySl IsNot Nothing AndAlso MySl.Count > 0 Then
                                            'remove_pollchange_id should be a value from 0 to the count of poll changes
                                            If RemovePollChange_ID > MySl.Count - 1 Then
                                                'no Poll Change to remove, remove_pollchange_id is too large
                                            Else
                                                Dim MyPC As Class_NoObfuscation.PollChange
                                                Try
                                                    ' GetByIndex returns the entry at that sorted
                                                    ' position. If the cast fails, the entry is marked
                                                    ' invalid, so the check below skips the removal.
                                                    MyPC = DirectCast(MySl.GetByIndex(RemovePollChange_ID), Class_NoObfuscation.PollChange)
                                                Catch ex As Exception
                                                    MyPC.ChangeAt = Nothing
                                                    MyPC.ChangeTo = -1
                                                End Try
                                                ' The entry is removed by its ChangeAt time. The
                                                ' device is saved only when something was removed.
                                                If MyPC.ChangeAt <> Nothing AndAlso MyPC.ChangeTo >= 0 Then
                                                    Class_NoObfuscation.PollChanges_Remove(MyPC.ChangeAt, zdDestination.ZWData.PollChanges)
                                                    DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zdDestination, zdDestination.dvRef)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Util.LogError("Exception in Z-Wave ConfigDevicePost(Remove Poll Change): " & ex.Message, Nothing, "")
                        ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Poll Change): " & ex.Message
                        ReturnTo(CDReturnTo.Nowhere)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    End Try

                End If

                Try
                    ' The audit is queued only when AuditRef equals ref and both the device and
                    ' its network resolve. AuditRef is set by an AuditStart_ key for this device,
                    ' in this post or an earlier one. Setting zdFunction and Audit lets the
                    ' dispatcher run the audit in this call, unless a slider key returns first.
                    If AuditStarted = True AndAlso AuditRef = ref Then

                        Try
                            zdDestination = DM.Device_Get(ref)
                        Catch
                            zdDestination = Nothing
                        End Try
                        If zdDestination IsNot Nothing Then
                            Try
                                zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                            Catch
                                zdNetwork = Nothing
                            End Try
                        End If
                        If zdNetwork IsNot Nothing AndAlso zdDestination IsNot Nothing Then
                            ConfigDeviceMessage = ""
                            FunctionMessage = ""
                            zdFunction = zdDestination
                            ConfigDeviceFunction = eConfigDeviceFunction.Audit
                            SpinnerSpinning = True
                            ReturnTo(CDReturnTo.Tabs)
                        End If
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Do Audit): " & ex.Message, Nothing, "")
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Do Audit): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try
                'Start UI Slider Code Open and Close
                Try
                    ' The slider keys open and close the three panels. Closing a panel clears its
                    ' flag, its ref and zdFunction, then returns CallbackOnce. Opening a panel
                    ' makes it the active function and returns CallbackTimer, so the dispatcher
                    ' handles it on the next callback.
                    If postData("node_associations_slider") = "tab_close" Then
                        NodeAssociationsDisplayed = False
                        NodeAssocRef = 0
                        zdFunction = Nothing
                        ReturnTo(CDReturnTo.Tabs)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    ElseIf postData("node_associations_slider") = "tab_open" Then
                        Try
                            zdDestination = DM.Device_Get(ref)
                        Catch
                            zdDestination = Nothing
                        End Try
                        If zdDestination IsNot Nothing Then
                            Try
                                zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                            Catch
                                zdNetwork = Nothing
                            End Try
                        End If

                        ' Opening the associations panel closes the settings panel.
                        ' NodeSettingsPostData is emptied so the handler is not given this opening
                        ' post as if it were a form submission.
                        NodeSettingsDisplayed = False
                        NodeAssociationsDisplayed = True
                        ' NodeAssocRef records which device the associations panel is open for.
                        NodeAssocRef = zdDestination.dvRef
                        zdFunction = zdDestination
                        ConfigDeviceFunction = eConfigDeviceFunction.Node_Associations
                        SpinnerSpinning = True
                        ReturnTo(CDReturnTo.Functions)
                        NodeSettingsPostData = ""
                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Associations Slider): " & ex.Message, Nothing, "")
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Associations Slider): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try
                Try
                    ' Order matters here. A firmware close is checked before the settings keys,
                    ' and a settings open (or a battery_ok_ key) before a firmware open. A post
                    ' carrying several slider keys acts only on the first match.
                    If postData("firmware_update_slider") = "tab_close" Then
                        NodeFirmwareUpdateDisplayed = False
                        NodeFirmwareUpdateRef = 0
                        zdFunction = Nothing
                        ReturnTo(CDReturnTo.Tabs)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    ElseIf postData("node_settings_slider") = "tab_close" Then
                        NodeSettingsDisplayed = False
                        NodeSettingsRef = 0
                        zdFunction = Nothing
                        ReturnTo(CDReturnTo.Tabs)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce

                    ElseIf postData("node_settings_slider") = "tab_open" Or SuccessBattery = True Then
                        'display the settings page
                        Try
                            zdDestination = DM.Device_Get(ref)
                        Catch
                            zdDestination = Nothing
                        End Try
                        If zdDestination IsNot Nothing Then
                            Try
                                zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                            Catch
                                zdNetwork = Nothing
                            End Try
                        End If

                        NodeAssociationsDisplayed = False
                        NodeSettingsDisplayed = True
                        NodeSettingsRef = zdDestination.dvRef
                        zdFunction = zdDestination
                        ConfigDeviceFunction = eConfigDeviceFunction.Node_Options
                        SpinnerSpinning = True
                        ReturnTo(CDReturnTo.Functions)
                        NodeSettingsPostData = ""
                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                    ElseIf postData("firmware_update_slider") = "tab_open" Or SuccessFirmware = True Then
                        Try
                            zdDestination = DM.Device_Get(ref)
                        Catch
                            zdDestination = Nothing
                        End Try
                        If zdDestination IsNot Nothing Then
                            Try
                                zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                            Catch
                                zdNetwork = Nothing
                            End Try
                        End If

                        ' Opening the firmware panel closes both the associations and settings
                        ' panels, so the dispatcher routes later posts to the firmware handler.
                        NodeAssociationsDisplayed = False
                        NodeSettingsDisplayed = False
                        NodeFirmwareUpdateDisplayed = True
                        NodeFirmwareUpdateRef = zdDestination.dvRef
                        zdFunction = zdDestination
                        ConfigDeviceFunction = eConfigDeviceFunction.FirmwareUpdate
                        SpinnerSpinning = True
                        ReturnTo(CDReturnTo.Functions)
                        NodeSettingsPostData = ""
                        Return Enums.ConfigDevicePostReturn.CallbackTimer
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Settings Slider): " & ex.Message, Nothing, "")
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Settings Slider): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try

                'not opening or closing a slider but can have input from the sliders or functions
                'these POST commands bring up the associations
                If postData IsNot Nothing Then
                    Try
                        ' With no slider change, a post that adds, deletes or requests
                        ' associations is stored whole in NodeSettingsPostData. The associations
                        ' handler parses it on the next callback.
                        If postData("add_association") = "Submit" Or DeleteAssociations = True Or GetAssocStarted = True Then
                            Try
                                zdDestination = DM.Device_Get(ref)
                            Catch
                                zdDestination = Nothing
                            End Try
                            If zdDestination IsNot Nothing Then
                                Try
                                    zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                                Catch
                                    zdNetwork = Nothing
                                End Try
                            End If

                            ConfigDeviceMessage = ""
                            FunctionMessage = ""
                            zdFunction = zdDestination
                            ConfigDeviceFunction = eConfigDeviceFunction.Node_Associations
                            SpinnerSpinning = True
                            ReturnTo(CDReturnTo.Functions)
                            NodeSettingsPostData = data
                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                        End If
                    Catch ex As Exception
                        Util.LogError("Exception in Z-Wave ConfigDevicePost(Add Association): " & ex.Message, Nothing, "")
                        ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Add Association): " & ex.Message
                        ReturnTo(CDReturnTo.Nowhere)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    End Try
                    Try
                        ' ZWCONFIG=TRUE is acted on only while the settings panel is open. The
                        ' whole post is kept for the settings handler, which applies it on the
                        ' next callback.
                        If postData("ZWCONFIG") = "TRUE" And NodeSettingsDisplayed = True Then
                            Try
                                zdDestination = DM.Device_Get(ref)
                            Catch
                                zdDestination = Nothing
                            End Try
                            If zdDestination IsNot Nothing Then
                                Try
                                    zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                                Catch
                                    zdNetwork = Nothing
                                End Try
                            End If

                            ConfigDeviceMessage = ""
                            FunctionMessage = ""
                            zdFunction = zdDestination
                            ConfigDeviceFunction = eConfigDeviceFunction.Node_Options
                            SpinnerSpinning = True
                            ReturnTo(CDReturnTo.Functions)
                            NodeSettingsPostData = data
                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                        End If
                    Catch ex As Exception
                        Util.LogError("Exception in Z-Wave ConfigDevicePost(Config Done Goto Options): " & ex.Message, Nothing, "")
                        ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Config Done Goto Options): " & ex.Message
                        ReturnTo(CDReturnTo.Nowhere)
                        Return Enums.ConfigDevicePostReturn.CallbackOnce
                    End Try
                End If

            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(General Error before Do Function): " & ex.Message, Nothing, "")
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(General Error before Do Function): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

' The dispatcher is reached either by falling through or by the jump near the top. It runs or
' polls the function named by ConfigDeviceFunction for zdFunction. Functions that take time return
' CallbackTimer and stay selected; the others fall through to the reset below.
Call_ConfigDeviceFunction:
            'Call function Door
            Try

                'see if a function is being run like setting up associations
                If ConfigDeviceFunction = eConfigDeviceFunction.Nada Then
                    ' With no function chosen, an open panel claims the post. The checks run in
                    ' order, so when several flags are set the last one wins: firmware over
                    ' settings, and settings over associations. The firmware panel keeps its own
                    ' copy of the post in NodeFirmwareUpdatePostData.
                    If NodeAssociationsDisplayed = True Then
                        ConfigDeviceFunction = eConfigDeviceFunction.Node_Associations
                        NodeSettingsPostData = data
                    End If
                    If NodeSettingsDisplayed = True Then
                        ConfigDeviceFunction = eConfigDeviceFunction.Node_Options
                        NodeSettingsPostData = data
                    End If
                    If NodeFirmwareUpdateDisplayed = True Then
                        ConfigDeviceFunction = eConfigDeviceFunction.FirmwareUpdate
                        NodeFirmwareUpdatePostData = data
                    End If
                End If

                ' The network is looked up again from zdFunction's home ID on every call. If it no
                ' longer exists, nothing is dispatched and control moves on to the button checks.
                If zdFunction IsNot Nothing AndAlso ConfigDeviceFunction <> eConfigDeviceFunction.Nada Then 'we are busy or just called a function
                    'make sure the network is still valid
                    zdNetwork = Nothing
                    Try
                        zdNetwork = DM.Network_Get_30(zdFunction.HomeID)
                    Catch ex As Exception
                        zdNetwork = Nothing
                    End Try
                    If zdNetwork IsNot Nothing Then

                        Select Case ConfigDeviceFunction

                            Case eConfigDeviceFunction.Audit
                                'Do Audit
                                Try

                                    ' The audit runs to completion within this call. Its text is
                                    ' kept in AuditResult, and the reset below sends the page back
                                    ' to the tabs.
                                    AuditResult = Util.ZWave_Audit_Node(zdFunction)
                                Catch ex As Exception
                                    AuditResult = "Error performing audit: " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Rescan
                                'Rescan node
                                Try
                                    If zdFunction IsNot Nothing Then
                                        If RescanObject Is Nothing Then
                                            Dim initialized As Boolean = False
                                            ' A node that is not always listening is first sent a
                                            ' no-operation frame. If it does not answer, a
                                            ' full-sync item is queued for its next wake-up
                                            ' instead, and the reset below ends the function
                                            ' without creating a rescan object.
                                            If zdNetwork.gZWave.IsListener(zdFunction) = False Then
                                                If zdFunction.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(zdFunction.Node_ID, True) = False Then
                                                    'Set the device up with a wakeup queue item for full sync
                                                    Dim wqi As New clsWakeUp_Queue_Item
                                                    wqi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
                                                    ' The wake-up queue is created on demand, so the
                                                    ' first item queued for a node also creates the
                                                    ' queue.
                                                    If zdFunction.ZWRoot.WakeUp_CQ Is Nothing Then zdFunction.ZWRoot.WakeUp_CQ = New Queue
                                                    zdFunction.ZWRoot.WakeUp_CQ.Enqueue(wqi)
                                                    FunctionMessage = Util.DeviceName(zdFunction) & " did not respond, the Rescan operation has been queued for the next time the device wakes up."
                                                    FunctionMessageNodeID = zdFunction.Node_ID
                                                Else
                                                    initialized = True
                                                End If

                                            Else
                                                initialized = True
                                            End If

                                            If initialized Then
                                                'we need to prevent this from being requested too rapidly
                                                RescanStarted = Date.MinValue
                                                ' RescanStarted is set to MinValue here so that the
                                                ' first status poll records the real start time and
                                                ' shows "Rescan Started".
                                                RescanObject = New clsRescanObject(zdFunction.API(Nothing).MyNetwork(), zdFunction)
                                                RescanObject.Start()
                                                'we need to have some kind of spinner going here
                                                SpinnerSpinning = True
                                                RFNSpinner = True
                                                ReturnTo(CDReturnTo.Functions)
                                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                                            End If
                                        Else
                                            ' Later callbacks poll the rescan object.
                                            ' Finished_Error, Finished_OK and Not_Started each
                                            ' report a message, stop the spinners and drop the
                                            ' object, so the next rescan creates a new one. Any
                                            ' other status keeps the function selected and returns
                                            ' CallbackTimer.
                                            If RescanObject.Status = clsRescanObject.eStatus.Finished_Error Then
                                                FunctionMessage = "Rescan Failed"
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RescanObject = Nothing
                                            ElseIf RescanObject.Status = clsRescanObject.eStatus.Finished_OK Then
                                                FunctionMessage = "Rescan of " & Util.DeviceName(zdFunction) & " finished.<br>" & vbCrLf &
                                                    "Check the log for warnings or errors."
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RescanObject = Nothing
                                            ElseIf RescanObject.Status = clsRescanObject.eStatus.Not_Started Then
                                                FunctionMessage = "Rescan Did Not Start Successfully - Please Try Again"
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RescanObject.Abort()
                                                RescanObject = Nothing
                                            Else
                                                'update status, wait for next callback
                                                If RescanStarted = Date.MinValue Then
                                                    RescanStarted = Date.Now
                                                    FunctionMessage = "Rescan Started"
                                                Else
                                                    ' Elapsed time counts from the first status poll. A
                                                    ' rescan first polled at 10:00:00 and polled again
                                                    ' at 10:01:30 shows 90 seconds, formatted by
                                                    ' FormatTimeSpan.
                                                    FunctionMessage = "Rescan in Progress (" & Util.FormatTimeSpan(Date.Now.Subtract(RescanStarted), True, True, False) & ")..."
                                                End If
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                ReturnTo(CDReturnTo.Functions)
                                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                                            End If
                                        End If

                                    End If
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Rescan): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Rescan): " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Remove
                                Try
                                    If zdFunction IsNot Nothing Then
                                        ' Remove and Replace share RemoveFailedNodeObject. The
                                        ' first call creates it and starts the operation on
                                        ' zdFunction's node; later calls read Error_Abort,
                                        ' Complete and Status. Either end state clears the object,
                                        ' and otherwise Status is shown while CallbackTimer keeps
                                        ' polling.
                                        If RemoveFailedNodeObject Is Nothing Then
                                            RemoveFailedNodeObject = New RFNSObject(zdFunction.API(Nothing).MyNetwork(), Nothing)
                                            RemoveFailedNodeObject.RemoveFailedNode(zdFunction.Node_ID)
                                            SpinnerSpinning = True
                                            RFNSpinner = True
                                            ReturnTo(CDReturnTo.Functions)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        Else
                                            If RemoveFailedNodeObject.Error_Abort Then
                                                FunctionMessage = RemoveFailedNodeObject.Status
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RemoveFailedNodeObject = Nothing
                                            ElseIf RemoveFailedNodeObject.Complete Then
                                                FunctionMessage = RemoveFailedNodeObject.Status
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RemoveFailedNodeObject = Nothing
                                            Else
                                                FunctionMessage = RemoveFailedNodeObject.Status
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                ReturnTo(CDReturnTo.Functions)
                                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Replace
                                Try
                                    If zdFunction IsNot Nothing Then
                                        If RemoveFailedNodeObject Is Nothing Then
                                            RemoveFailedNodeObject = New RFNSObject(zdFunction.API(Nothing).MyNetwork(), Nothing)
                                            RemoveFailedNodeObject.ReplaceFailedNode(zdFunction.Node_ID)
                                            SpinnerSpinning = True
                                            RFNSpinner = True
                                            ReturnTo(CDReturnTo.Functions)
                                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                                        Else
                                            If RemoveFailedNodeObject.Error_Abort Then
                                                FunctionMessage = RemoveFailedNodeObject.Status
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RemoveFailedNodeObject = Nothing
                                            ElseIf RemoveFailedNodeObject.Complete Then
                                                FunctionMessage = RemoveFailedNodeObject.Status
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                SpinnerSpinning = False
                                                RFNSpinner = False
                                                RemoveFailedNodeObject = Nothing
                                            Else
                                                ' While a replace runs, "ReplaceAbort" anywhere in
                                                ' the raw post text aborts it, and its status is
                                                ' replaced with "Function Aborted".
                                                If data.Contains("ReplaceAbort") Then
                                                    RemoveFailedNodeObject.ReplaceFailedNodeAbort()
                                                    RemoveFailedNodeObject.Status = "Function Aborted"
                                                End If
                                                FunctionMessage = RemoveFailedNodeObject.Status
                                                FunctionMessageNodeID = zdFunction.Node_ID
                                                ReturnTo(CDReturnTo.Functions)
                                                Return Enums.ConfigDevicePostReturn.CallbackTimer
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Optimize_Light
                                Try
                                    ' A light optimise is a single no-operation frame; whether the
                                    ' node acknowledges it decides the message.
                                    If zdFunction.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(zdFunction.Node_ID, True) Then
                                        FunctionMessage = "Successfully sent a frame to node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ") which was acknowledged."
                                    Else
                                        FunctionMessage = "Failed to reach node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ")"
                                    End If
                                    FunctionMessageNodeID = zdFunction.Node_ID
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Light Optimize): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Light Optimize): " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Find_Best
                                Try
                                    Dim TempSuccess As Boolean = False
                                    ' Find_Best_Interface sets TempSuccess through its
                                    ' by-reference argument, and only that flag picks the message.
                                    zdFunction.API(Nothing).gZWave.Find_Best_Interface(zdFunction, TempSuccess, True)

                                    If TempSuccess Then
                                        FunctionMessage = "Successfully updated the best interface for node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ")."
                                    Else
                                        FunctionMessage = "Failed to update the default interface for node " & zdFunction.Node_ID.ToString & " (" & Util.DeviceName(zdFunction) & ")."
                                    End If

                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Find Best Interface): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Find Best Interface): " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Optimize_Regular, eConfigDeviceFunction.Optimize_Full
                                'Do Optimize Node
                                Try
                                    Dim MYRNNURESULT As ZW_ConstantsEnums.RNNU_ARR_Returns = ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
                                    Dim MyARRFlag As Boolean = True
                                    ' Regular and Full differ only in the second argument passed
                                    ' to Optimize_Node: True for Regular and False for Full.
                                    If ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Full Then MyARRFlag = False
                                    MYRNNURESULT = zdFunction.API(Nothing).Optimize_Node(zdFunction.Node_ID, MyARRFlag, False, True, False)

                                    ' Every RNNU success value maps to a success message, whatever
                                    ' its ARR part says. The cannot-reach, error, not-started,
                                    ' controller and environment results report a failure. Any
                                    ' value not listed gives the unknown-error text.
                                    Select Case MYRNNURESULT
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Cannot_Reach
                                            FunctionMessage = "Optimization not executed, cannot reach node."
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                                            FunctionMessage = "Optimization succeeded"
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
                                            FunctionMessage = "Not attempted on a controller."
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment
                                            FunctionMessage = "Not attempted due to an environment error."
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                                            FunctionMessage = "Optimize encountered an error, device may not be communicating."
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                                            FunctionMessage = "Optimize was not started, device may not be communicating."
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Error
                                            FunctionMessage = "Optimization succeeded"
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                                            FunctionMessage = "Optimization succeeded"
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                                            FunctionMessage = "Optimization succeeded"
                                        Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful
                                            FunctionMessage = "Optimization succeeded."
                                        Case Else
                                            FunctionMessage = "Failed due to an unknown error."
                                    End Select

                                    FunctionMessageNodeID = zdFunction.Node_ID
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(Optimize): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Optimize): " & ex.Message
                                End Try

                            Case eConfigDeviceFunction.Node_Options
                                Try
                                    ' The stored post is forwarded only while the settings panel
                                    ' is open and only when it is non-empty, so the post that
                                    ' opened the panel, which was cleared, is never sent.
                                    If NodeSettingsDisplayed = True Then
                                        If NodeSettingsPostData Is Nothing Then NodeSettingsPostData = ""
                                        If NodeSettingsPostData <> "" Then
                                            SettingsPage.ZWave_Settings_POST(zdFunction, zdNetwork, NodeSettingsPostData)
                                        End If
                                        FunctionMessageNodeID = zdFunction.Node_ID
                                    End If
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(POST to Settings Page): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(POST to Settings Page): " & ex.Message
                                    ReturnTo(CDReturnTo.Nowhere)
                                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                                End Try

                            Case eConfigDeviceFunction.Node_Associations
                                'Manage node associations
                                Try
                                    If NodeAssociationsDisplayed = True Then
                                        Dim AssRetStr As String = ""
                                        If NodeSettingsPostData Is Nothing Then NodeSettingsPostData = ""
                                        If NodeSettingsPostData <> "" Then
                                            ' The associations handler returns the text to show.
                                            ' Its input comes from the same NodeSettingsPostData
                                            ' buffer that the settings handler uses.
                                            AssRetStr = AssPage.Manage_ZWave_Ass_Post(zdNetwork, NodeSettingsPostData)
                                            FunctionMessage = AssRetStr
                                        End If
                                        FunctionMessageNodeID = zdFunction.Node_ID
                                    End If
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(POST to Associations Page): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(POST to Associations Page): " & ex.Message
                                    ReturnTo(CDReturnTo.Nowhere)
                                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                                End Try

                            Case eConfigDeviceFunction.FirmwareUpdate 'update firmware
                                Try
                                    If NodeFirmwareUpdateDisplayed = True Then
                                        If NodeFirmwareUpdatePostData Is Nothing Then NodeFirmwareUpdatePostData = ""
                                        If NodeFirmwareUpdatePostData <> "" Then
                                            SettingsPage.ZWave_Settings_POST(zdFunction, zdNetwork, NodeFirmwareUpdatePostData)
                                        End If
                                        FunctionMessageNodeID = zdFunction.Node_ID
                                        SpinnerSpinning = False
                                        ' While FirmwareUpdateInProgress is set, CallbackTimer is
                                        ' returned without resetting ConfigDeviceFunction. Each
                                        ' callback therefore parses the firmware keys again and
                                        ' comes back here. SpinnerSpinning is cleared before this
                                        ' return, unlike the other long functions.
                                        If FirmwareUpdateInProgress Then Return Enums.ConfigDevicePostReturn.CallbackTimer
                                    End If
                                Catch ex As Exception
                                    Util.LogError("Exception in Z-Wave ConfigDevicePost(POST to Firmware Update Page): " & ex.Message, Nothing, "")
                                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(POST to Firmware Update Page): " & ex.Message
                                    ReturnTo(CDReturnTo.Nowhere)
                                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                                End Try

                        End Select
                        Try
                            ' This is reached when a function finished in this call. An audit
                            ' returns to the tabs and other functions return to the functions
                            ' view. ConfigDeviceFunction goes back to Nada, so the next post is
                            ' parsed normally.
                            If ConfigDeviceFunction = eConfigDeviceFunction.Audit Then
                                ReturnTo(CDReturnTo.Tabs)
                            Else
                                ReturnTo(CDReturnTo.Functions)
                            End If
                            ConfigDeviceFunction = eConfigDeviceFunction.Nada
                            SpinnerSpinning = False
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        Catch ex As Exception
                            Util.LogError("Exception in Z-Wave ConfigDevicePost(CallbackOnce): " & ex.Message, Nothing, "")
                            ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(CallbackOnce): " & ex.Message
                            ReturnTo(CDReturnTo.Nowhere)
                            Return Enums.ConfigDevicePostReturn.CallbackOnce
                        End Try
                    End If
                End If

                'see if one of the node functions was requested
                Try
                    ' A function button starts here only when nothing was dispatched above and the
                    ' form's ref matches. The first button key found selects the function and
                    ' returns CallbackTimer; the next callback then jumps to the dispatcher, which
                    ' starts it.
                    If AuditStarted = True AndAlso Temp_ref = ref Then
                        ReturnTo(CDReturnTo.Functions)
                        Try
                            zdDestination = DM.Device_Get(ref)
                        Catch ex As Exception
                            zdDestination = Nothing
                        End Try
                        If zdDestination IsNot Nothing Then
                            Try
                                zdNetwork = DM.Network_Get_30(zdDestination.HomeID)
                            Catch ex As Exception
                                zdNetwork = Nothing
                            End Try
                        End If
                        If zdNetwork IsNot Nothing AndAlso zdDestination IsNot Nothing Then
                            For i As Integer = 0 To postData.Count - 1

                                id = postData.GetKey(i)
                                value = postData(id).Trim

                                If id Is Nothing Then id = ""
                                If String.IsNullOrEmpty(id.Trim) Then Continue For

                                ' The function message div is cleared on each key examined, before
                                ' the button checks.
                                callback.ConfigDivToUpdateAdd("functionmessage", "")
                                If id.Trim = "Rescan" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Rescan
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                                If id.Trim = "Remove" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Remove
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                                If id.Trim = "Replace" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Replace
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                                If id.Trim = "Optimize_Light" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Light
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                                If id.Trim = "Optimize_Regular" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Regular
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                                If id.Trim = "Optimize_Full" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Optimize_Full
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                                If id.Trim = "Find_Best_Interface" Then
                                    ConfigDeviceMessage = ""
                                    FunctionMessage = ""
                                    zdFunction = zdDestination
                                    ConfigDeviceFunction = eConfigDeviceFunction.Find_Best
                                    SpinnerSpinning = True
                                    ReturnTo(CDReturnTo.Functions)
                                    Return Enums.ConfigDevicePostReturn.CallbackTimer
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    Util.LogError("Exception in Z-Wave ConfigDevicePost(GotFunction, Setting CallbackTimer): " & ex.Message, Nothing, "")
                    ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(GotFunction, Setting CallbackTimer): " & ex.Message
                    ReturnTo(CDReturnTo.Nowhere)
                    Return Enums.ConfigDevicePostReturn.CallbackOnce
                End Try

                'Look for an ID tag
                For i As Integer = 0 To postData.Count - 1

                    id = postData.GetKey(i)
                    value = postData(id).Trim

                    If id Is Nothing Then id = ""
                    If String.IsNullOrEmpty(id.Trim) Then Continue For
                    If value Is Nothing Then value = ""

                    ' An "id" value ending in _save, in any case, makes the host save its events
                    ' and devices, and the dialog ends with DoneAndSave.
                    If id.Trim.ToLower() = "id" Then
                        If value.Trim.ToLower().EndsWith("_save") Then
                            hs.SaveEventsDevices()
                            Return Enums.ConfigDevicePostReturn.DoneAndSave
                        End If
                    End If
                Next

            Catch ex As Exception
                Util.LogError("Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message, Nothing, "")
                ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message
                ReturnTo(CDReturnTo.Nowhere)
                Return Enums.ConfigDevicePostReturn.CallbackOnce
            End Try

            ' When nothing in this post resolved a device, the device named by the ref field is
            ' checked. A firmware status other than Uninitialized means an update is under way, so
            ' CallbackTimer keeps the page refreshing. A missing ref leaves Temp_ref at 0.
            If zdDestination Is Nothing Then
                Try
                    zdDestination = DM.Device_Get(Temp_ref)
                Catch
                    zdDestination = Nothing
                End Try
                If zdDestination IsNot Nothing Then
                    Select Case zdDestination.Firmware_Status
                        Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                            'do nothing
                        Case Else
                            Return Enums.ConfigDevicePostReturn.CallbackTimer
                    End Select
                End If

            End If

            Return Enums.ConfigDevicePostReturn.CallbackOnce

        End Function
    End Class

End Namespace
