' Builds the HTML for two Z-Wave device settings sections and handles the form post for one of
' them. On the user code page the user picks a slot from a drop-down. The post handler stores that
' choice in the shared field user_code_current, and the next render reads it back, asks the device
' for that slot and shows one row with status-specific content plus Add and Remove buttons. Those
' buttons post a key ending in the slot number, and the handler parses it, encodes the typed code
' and sends a set request. The meter pulse section only renders its input fields and a submit
' button.
Imports System.Text
Imports HomeSeerAPI
Imports HSPI_ZWave.Web_UI_Util
Imports Scheduler

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings : Inherits PageBuilderAndMenu.clsPageBuilder

#Region "  User Codes"

    ''' <summary>
    ''' Returns HTML table rows, not a whole page. It first checks that the device exists and its
    ''' root supports the User Code class. It then gets the slot count, from the cached value or
    ''' from the device, and builds the slot drop-down. Only when a slot is already chosen does it
    ''' make a live request to the device for that slot's status and code. If anything throws, the
    ''' catch returns a red error block in place of the rows, so the caller always gets a string.
    ''' </summary>
    Private Function ZWave_User_Codes(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0,
                                      PageName As String) As String
        Try
            Dim stb As New System.Text.StringBuilder

            If zd Is Nothing Then
                stb.Append("<b>" & RM.GS("user_code_page") & "</b>")
                Return stb.ToString
            End If

            If Not zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.USER_CODE) Then
                stb.Append("<b>" & RM.GS("user_code_page2") & Util.DeviceName(zd) & RM.GS("parent_not_supp") & "</b>")
                Return stb.ToString
            End If

            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("tableheader", 8) & vbCrLf)
            stb.Append("<b>" & vbCrLf)
            stb.Append("User Codes and Status" & vbCrLf)
            stb.Append("</b>" & vbCrLf)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 8) & vbCrLf)
            stb.Append("<hr>" & vbCrLf)
            stb.Append("<br>" & vbCrLf & vbCrLf)

            stb.Append(HTML_StartFont("#000080") & vbCrLf)
            stb.Append(RM.GS("config_codes"))
            stb.Append("<br>" & vbCrLf & RM.GS("change_code") & "<br>" & vbCrLf)
            stb.Append(RM.GS("config_codes2"))
            stb.Append("</font>" & vbCrLf)
            stb.Append("<br>" & vbCrLf & vbCrLf)

            stb.Append("<hr>" & vbCrLf)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            Dim j As Integer = 0
            Dim user_string As String = ""
            Dim pass_string As String = ""

            Dim bytep As Byte() = Nothing
            Dim i As Integer
            Dim user_code_status As ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS

            Dim buf() As Byte
            Dim user_code_current As Byte
            user_code_current = 0
            ' The slot is not a parameter. It comes from the class field that
            ' Handle_ZWave_User_Code_Post sets when the drop-down posts, so a render shows
            ' whichever slot was chosen on the previous post. Zero means no slot is chosen yet.
            user_code_current = Me.user_code_current
            If gDebugLog Then LogDebug("Current user code being displayed is: " & user_code_current.ToString)

            ' A stored count of 0 is treated as unknown, so the device is asked again. Only a
            ' positive answer is cached and saved to the database, so a device that reports 0 is
            ' queried again on every render. A failed save is ignored, and the count is still used
            ' for this render.
            If zd.ZWData.User_Codes_Count = 0 Then
                j = zd.API.App.USER_CODE_USERS_NUMBER_GET_Real(zd)
                If j > 0 Then
                    zd.ZWData.User_Codes_Count = j
                    Try
                        DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                    Catch ex As Exception
                    End Try
                End If
            Else
                j = zd.ZWData.User_Codes_Count
            End If
            Dim jqdlCodeChoose As clsJQuery.jqDropList = Nothing
            Dim jqbt As clsJQuery.jqButton = Nothing
            Dim code_shown As Boolean = False

            If j > 0 Then
                ' The drop-down's field name is the same key the post handler matches. The blank
                ' first item posts an empty value, which makes the handler exit without changing
                ' the chosen slot. The item whose number equals user_code_current is marked
                ' selected.
                jqdlCodeChoose = New clsJQuery.jqDropList("user_code_current", PageName, True)
                jqdlCodeChoose.AddItem(" ", " ", True)
                For i = 1 To j
                    jqdlCodeChoose.AddItem(i.ToString, i.ToString, user_code_current = i)
                Next
                stb.Append(HTML_StartRow())
                stb.Append(HTML_StartCell("tablecell", 8))
                stb.Append(RM.GS("choose_code"))
                stb.Append(jqdlCodeChoose.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

                If user_code_current > 0 Then
                    ' The Do loop runs at most once and acts as a block that any failed check can
                    ' leave with Exit Do. code_shown records whether a row was written, and if
                    ' none was, a retrieval error row is shown after the loop.
                    Do
                        bytep = zd.API.App.USER_CODE_USER_CODE_GET(zd, user_code_current)
                        If bytep Is Nothing Then Exit Do 'Error
                        ' A five-byte reply that reads as the text ERROR is treated as a failed
                        ' request rather than a report.
                        If bytep.Length = 5 And (System.Text.Encoding.Default.GetString(bytep, 0, bytep.Length) = "ERROR") Then Exit Do 'Error
                        ' A reply is accepted only when its first two bytes are &H63 and &H3 and
                        ' its third byte echoes the requested slot. A report for some other slot
                        ' is therefore treated as an error.
                        If bytep(0) = &H63 And bytep(1) = &H3 And bytep(2) = user_code_current Then
                            'Valid Reply
                        Else
                            Exit Do 'Error
                        End If
                        ' The fourth byte is the slot status. It picks which branch of the Select
                        ' Case below draws the code cell.
                        user_code_status = CType(Convert.ToInt32(bytep(3)), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS)
                        Try
                            ' The code bytes run from index 4 to the end of the reply. The VB
                            ' bound bytep.Length - 5 gives bytep.Length - 4 elements. For example,
                            ' a 10-byte reply yields a 6-byte code copied from reply indexes 4
                            ' through 9.
                            Dim bytecode(bytep.Length - 5) As Byte
                            Array.Copy(bytep, 4, bytecode, 0, bytecode.Length)

                            pass_string = ""

                            If zd.ZWRoot.Manufacturer_ID = ZW_ConstantsEnums.ManufacturerSpecific_Mfgs.Schlage Then
                                'Schlage lock code handling
                                If zNet.gZWave.Schlage_Lock(zd) = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                                    pass_string = ""

                                    For i = 0 To 3  '  From 0 to 9.
                                        ' Version 1 Schlage locks store each digit as its numeric
                                        ' value, so adding 48 turns it into the ASCII digit. For
                                        ' example, byte 7 becomes Chr(55), which is "7". Only the
                                        ' first four bytes are read, so a code shorter than four
                                        ' bytes throws and is shown as ERROR by the catch.
                                        pass_string = pass_string & vblib.Chr(bytecode(i) + 48)
                                    Next
                                Else
                                    pass_string = System.Text.ASCIIEncoding.ASCII.GetString(bytecode, 0, bytecode.Length).Trim
                                    pass_string = pass_string.Replace(1, "")
                                End If
                            Else
                                ' Other devices send the code as ASCII text. Trailing NUL padding
                                ' is removed so that the length used for the X mask counts only
                                ' real characters.
                                pass_string = System.Text.ASCIIEncoding.ASCII.GetString(bytecode, 0, bytecode.Length).Trim
                                pass_string = pass_string.Replace(vblib.Chr(0), "")
                            End If
                        Catch ex As Exception
                            ' A decode failure gives the text ERROR rather than stopping the page.
                            ' The masked display then shows five X characters.
                            pass_string = "ERROR"
                        End Try
                        stb.Append(HTML_StartRow() & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 2))
                        user_string = user_code_current.ToString
                        ' Pads the slot number to three characters with non-breaking spaces so the
                        ' rows line up. For example, slot 7 becomes "&nbsp;&nbsp;7".
                        user_string = user_string.PadLeft(3, "X"c)
                        user_string = user_string.Replace("X", "&nbsp;")
                        stb.Append("User Code " & user_string & vbCrLf)
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecell", 3))
                        Select Case user_code_status
                            Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set
                                '  text box for user code, 8 numbers
                                Dim jqTB As New clsJQuery.jqTextBox("user_code", "text", "", PageName, 8, False)
                                stb.Append(jqTB.Build)
                                stb.Append("  Name: ")
                                Dim jqTB2 As New clsJQuery.jqTextBox("user_code_name", "text", "", PageName, 32, False)
                                stb.Append(jqTB2.Build)
                            Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied
                                'Label showing the value of the code -- as an X for each character.
                                Dim pincode_hidden As String = ""
                                Dim user As String
                                For i = 1 To pass_string.Length
                                    pincode_hidden &= "X"
                                Next

                                ' By default the code is masked with one X per decoded character.
                                ' If a PIN code is stored for this home ID, node and slot, that
                                ' text is shown in place of the mask. Both the code and the stored
                                ' user name are HTML-encoded before they are written.
                                buf = LockGetPinCode(zd.HomeID, zd.Node_ID, user_code_current)
                                If buf IsNot Nothing Then pincode_hidden = System.Text.ASCIIEncoding.ASCII.GetString(buf)
                                stb.Append(System.Net.WebUtility.HtmlEncode(pincode_hidden) & vbCrLf)
                                'Label showing Name of user in the zCommandClass
                                user = LockGetPinUser(zd.HomeID, zd.Node_ID, user_code_current)
                                stb.Append("  User: " & System.Net.WebUtility.HtmlEncode(user))
                            Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Reserved_by_administrator
                                stb.Append("(Reserved)")
                            Case ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Status_not_available
                                stb.Append("(Unknown Status)")
                            Case Else
                                stb.Append("(Error)")
                        End Select
                        stb.Append("</td>")
                        '  Now a remove and an add button.
                        stb.Append(HTML_StartCell("tablecell", 1))
                        ' Each button's name ends in the slot number. The post handler strips the
                        ' prefix to recover the slot, so renaming these prefixes means changing
                        ' the Mid offsets there too.
                        jqbt = New clsJQuery.jqButton("user_code_add_" & user_code_current.ToString, "Add", PageName,
                                                      True)
                        stb.Append(jqbt.Build)
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecell", 1))
                        jqbt = New clsJQuery.jqButton("user_code_remove_" & user_code_current.ToString, "Remove",
                                                      PageName, True)
                        stb.Append(jqbt.Build)
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecell", 1))
                        stb.Append("&nbsp;" & vbCrLf)
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf & vbCrLf)

                        i = i Xor 1

                        code_shown = True
                        Exit Do

                    Loop
                    If Not code_shown Then
                        stb.Append(HTML_StartRow())
                        stb.Append(HTML_StartCell("tablecell", 8))
                        stb.Append(RM.GS("error_retrieve"))
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                    End If
                End If
            Else
                ' A slot count of zero, whether cached or just queried, means no drop-down is
                ' drawn, and this red notice is shown in its place.
                stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
                stb.Append(RM.GS("number_codes") & vbCrLf)
                stb.Append("</font>" & vbCrLf)
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("<br>" & vbCrLf & vbCrLf)
            End If

            stb.Append("<br>" & vbCrLf)
            stb.Append("<br>" & vbCrLf & vbCrLf)

            Return stb.ToString
        Catch ex As Exception
            LogError("Exception in Z-Wave User Codes settings page: " & ex.Message)
            Dim stb As New StringBuilder
            stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
            stb.Append("ERROR in Z-Wave User Codes Settings Page")
            stb.Append("</b><br>" & vbCrLf)
            stb.Append("Exception=" & ex.Message)
            stb.Append("</font><br>" & vbCrLf & "<br>" & vbCrLf)
            Return stb.ToString
        End Try
    End Function

    ''' <summary>
    ''' Reads one posted form. It picks out the device reference, the typed code and name, a new
    ''' slot choice, and at most one Add or Remove button key. It then resolves the device and
    ''' network and sends one user code set request for the slot taken from the button key. Failures
    ''' are logged, and the device or network lookup failures and missing Add codes are also added
    ''' as HTML lines to gLastConfigError for later display. A post that only changes the drop-down
    ''' updates user_code_current and sends nothing.
    ''' </summary>
    Private Sub Handle_ZWave_User_Code_Post(ByRef parts As Specialized.NameValueCollection)
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        Dim i As Integer
        Dim n As Byte

        Dim dvref As Integer = -1
        Dim zd As clsZWaveDevice = Nothing
        Dim doAdd As Boolean = False
        Dim doDel As Boolean = False
        Dim Code() As Byte = Nothing
        Dim User_Code As String = ""
        Dim key_field As String = ""
        Dim value_field As String = ""
        Dim user_name As String = ""

        '  Step through the components looking for the user code fields in the input.
        For i = 0 To parts.Count - 1
            key_field = parts.GetKey(i)
            value_field = parts(key_field).Trim

            If key_field Is Nothing Then
                Continue For
            End If
            If String.IsNullOrEmpty(key_field.Trim) Then
                Continue For
            End If
            ' The device reference key is matched case-insensitively as either dvref or ref.
            ' Convert.ToInt32 is not wrapped here, so a non-numeric value throws out of this
            ' method.
            If key_field.Trim.ToLower = "dvref" Or key_field.Trim.ToLower = "ref" Then
                dvref = Convert.ToInt32(value_field.Trim)
            ElseIf key_field.Trim = "user_code" Then
                User_Code = value_field
            ElseIf key_field.Trim = "user_code_name" Then
                user_name = value_field
            ElseIf key_field.Trim = "user_code_current" Then
                '  get the user that was selected first, in order to display the
                '  codes.
                If String.IsNullOrEmpty(value_field.Trim) Then Exit Sub
                Me.user_code_current = Convert.ToByte(value_field)
            ElseIf key_field.StartsWith("user_code_add_") Then
                Dim cmd As String = ""
                ' The prefix "user_code_add_" is 14 characters, so Mid from position 15 leaves the
                ' slot number. For example, "user_code_add_12" gives "12". If parsing fails, n
                ' becomes Nothing, which for a Byte is 0, and the check after device lookup then
                ' stops the post.
                cmd = vblib.Mid(key_field, 15)
                Try
                    n = Convert.ToByte(cmd.Trim)
                Catch ex As Exception
                    n = Nothing
                End Try
                doAdd = True
            ElseIf key_field.StartsWith("user_code_remove_") Then
                Dim cmd As String = ""
                ' The prefix "user_code_remove_" is 17 characters, so Mid from position 18 leaves
                ' the slot number. For example, "user_code_remove_3" gives 3.
                cmd = vblib.Mid(key_field, 18)
                Try
                    n = Convert.ToByte(cmd.Trim)
                Catch ex As Exception
                    n = Nothing
                End Try
                doDel = True
            End If
        Next

        ' The device is looked up only for a positive reference. Lookup exceptions are turned into
        ' Nothing so that the single not-found branch below handles both cases.
        If dvref > 0 Then
            Try
                zd = DM.Device_Get(dvref)
            Catch ex As Exception
                zd = Nothing
            End Try
        End If

        ' gLastConfigError collects messages across posts, so it is set to an empty string before
        ' anything is appended to it.
        If gLastConfigError Is Nothing Then gLastConfigError = ""
        If zd Is Nothing Then
            LogError("An attempt was made to modify user codes for a Z-Wave device that could not be found.")
            gLastConfigError = gLastConfigError & "<br>" & vbCrLf &
                               "Error: An attempt was made to modify user codes for a Z-Wave device that could not be found.<br>" &
                               vbCrLf
            Exit Sub
        End If

        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Try
            ' The network is found by the device's raw home ID. Its lookup is needed even for
            ' non-Schlage devices because the encoding branch below calls into it.
            zNet = DM.Network_Get(zd.HomeIDRaw)
        Catch ex As Exception
            zNet = Nothing
        End Try

        If zNet Is Nothing Then
            LogError("An attempt was made to modify user codes for a Z-Wave network that could not be found.")
            gLastConfigError = gLastConfigError & "<br>" & vbCrLf &
                               "Error: An attempt was made to modify user codes for a Z-Wave network that could not be found.<br>" &
                               vbCrLf
            Exit Sub
        End If

        ' Slot numbers start at 1, so 0 means no usable Add or Remove key was posted, or its
        ' number did not parse. This also ends drop-down-only posts that had no button key.
        If n = 0 Then Exit Sub

        ' Only one action per post is allowed. A form carrying both an Add and a Remove key is
        ' logged and dropped.
        If doAdd And doDel Then
            LogError("Z-Wave User Code Add/Remove internal error.")
            Exit Sub
        End If

        If Not String.IsNullOrEmpty(User_Code) Then
            If zd.ZWRoot.Manufacturer_ID = ZW_ConstantsEnums.ManufacturerSpecific_Mfgs.Schlage Then
                'Schlage lock code handling
                If zNet.gZWave.Schlage_Lock(zd) = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                    Dim du As Integer
                    ' For Version 1 Schlage locks the code becomes exactly four bytes, one digit
                    ' value per byte. Input beyond four characters is ignored, and unfilled
                    ' positions stay zero from the ReDim. For example, "12a" gives {1,2,0,0} and
                    ' "123456" gives {1,2,3,4}. A "0" digit and any non-digit both map to 0.
                    ReDim Code(3)
                    User_Code = User_Code.Trim
                    du = (User_Code.Length - 1)
                    If du > 3 Then
                        du = 3
                    End If
                    For i = 0 To du
                        If (i + 1) > vblib.Len(User_Code) Then
                            Code(i) = 0
                        Else
                            Dim s As String = vblib.Mid(User_Code, i + 1, 1)
                            Select Case s
                                Case "1"
                                    Code(i) = CByte(1)
                                Case "2"
                                    Code(i) = CByte(2)
                                Case "3"
                                    Code(i) = CByte(3)
                                Case "4"
                                    Code(i) = CByte(4)
                                Case "5"
                                    Code(i) = CByte(5)
                                Case "6"
                                    Code(i) = CByte(6)
                                Case "7"
                                    Code(i) = CByte(7)
                                Case "8"
                                    Code(i) = CByte(8)
                                Case "9"
                                    Code(i) = CByte(9)
                                Case Else
                                    Code(i) = 0
                            End Select
                        End If
                    Next
                Else
                    ' Other Schlage versions, like all other makers, take the code as its ASCII
                    ' bytes. For example, "4321" is sent as four bytes.
                    Code = System.Text.ASCIIEncoding.ASCII.GetBytes(User_Code.Trim)
                End If
            Else
                Code = System.Text.ASCIIEncoding.ASCII.GetBytes(User_Code.Trim)
            End If
        End If
        If doAdd Then
            ' Code is still Nothing when no user_code field was posted or it was empty. An Add
            ' then reports a missing code instead of sending a request.
            If Code Is Nothing Then
                LogError("Z-Wave User Code Add - User code was not provided.")
                gLastConfigError = gLastConfigError & "<br>" & vbCrLf &
                                   "Error: Z-Wave User Code Add - User code was not provided.<br>" & vbCrLf
            Else
                If Code.Length = 0 Then
                    LogError("Z-Wave User Code Add - User code was not provided.")
                    gLastConfigError = gLastConfigError & "<br>" & vbCrLf &
                                       "Error: Z-Wave User Code Add - User code was not provided.<br>" & vbCrLf
                Else
                    ' An Add marks the slot Occupied and sends the encoded code together with the
                    ' entered name, addressed by node ID, slot and home ID.
                    zd.API.App.USER_CODE_USER_CODE_SET(zd.Node_ID, n,
                                                  ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied, Code, -1,
                                                  user_name, zd.HomeID)
                End If
            End If
        ElseIf doDel Then
            ' A Remove sends no code bytes and marks the slot Available_not_set with an empty
            ' name. Any text typed in the code box on the same post is therefore ignored.
            Code = Nothing
            zd.API.App.USER_CODE_USER_CODE_SET(zd.Node_ID, n,
                                          ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set, Code, 0,
                                          "", zd.HomeID)
        End If
    End Sub

#End Region
#Region "Regional METER PULSE"

    ''' <summary>
    ''' Builds the meter pulse rows only after confirming the device exists and its root supports
    ''' the Meter Pulse class. Its output is a form with a scale text box, a numeric divisor box
    ''' that starts at 0, a hidden field holding the device reference, and one submit button. It
    ''' reads no current scale or divisor, so both boxes always start out blank or at 0.
    ''' </summary>
    Private Function ZWave_METER_PULSE(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0,
                                       PageName As String) As String
        Dim stb As New StringBuilder

        If zd Is Nothing Then
            stb.Append("<b>Z-Wave Settings Page (Meter Pulse) was called without a device reference.</b>")
            Return stb.ToString
        End If

        If Not zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.METER_PULSE) Then
            stb.Append("<b>Z-Wave Settings Page (Meter Pulse) was called with " & Util.DeviceName(zd) &
                       "but its parent device does not support the METER PULSE class - cannot continue.</b>")
            Return stb.ToString
        End If

        stb.Append(HTML_StartRow() & vbCrLf)
        stb.Append(HTML_StartCell("tableheader", 8) & vbCrLf)
        stb.Append("<b>" & vbCrLf)
        stb.Append("Meter Pulse Scale Configuration" & vbCrLf)
        stb.Append("</b>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        stb.Append(HTML_StartRow() & vbCrLf)
        stb.Append(HTML_StartCell("tablecell", 8) & vbCrLf)
        stb.Append("<hr>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)

        stb.Append(HTML_StartFont("#000080") & vbCrLf)
        stb.Append("The Meter Pulse command class allows a device to count pulses, or changes in the state of a connected sensor device.")
        stb.Append("<br>" & vbCrLf)
        stb.Append("Use this page to set a scale text appropriate for your use," &
                   " and to set a divisor, which will be used to map a number of") _
        .Append(" pulses into the unit of measure for the scale you have chosen.")
        stb.Append("<br>" & vbCrLf)
        stb.Append("<b>For example: </b>If you are using this device to count pulses on a water meter, and the") _
            .Append(" number of pulses per gallon is 254, then set the scale to 'gal' and the divisor to 254.")
        stb.Append("</font>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)

        stb.Append(HTML_StartFont("#D58000") & "<b>")
        stb.Append("Note: This changes the device's value/status pairs and does not send a signal to the device." &
            "  The result of the change") _
            .Append(
                " therefore cannot be shown here.  Please view the device's status to determine if the scale and divisor were set correctly.")
        stb.Append("</b></font>" & vbCrLf)

        stb.Append("<hr>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        Dim jqTB As clsJQuery.jqTextBox = Nothing
        Dim jqbt As clsJQuery.jqButton = Nothing
        stb.Append(HTML_StartRow() & vbCrLf)
        stb.Append(HTML_StartCell("tablecell", 3))
        stb.Append("Scale Text (e.g. 'gal' for gallons):")
        jqTB = New clsJQuery.jqTextBox("MP_scale", "text", "", PageName, 8, False)
        stb.Append(jqTB.Build() & vbCrLf)
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell", 3))
        stb.Append("Divisor:")
        jqTB = New clsJQuery.jqTextBox("MP_divisor", "number", "0", PageName, 4, False)
        stb.Append(jqTB.Build() & vbCrLf)
        stb.Append("</td>")
        ' The hidden MP_dvref field carries the device reference with the posted scale and
        ' divisor, because the form itself holds no other device identifier.
        stb.Append(AddHidden("MP_dvref", zd.dvRef.ToString))
        stb.Append(HTML_StartCell("tablecell", 2))
        jqbt = New clsJQuery.jqButton("MP_Set", "Set Scale and Divisor", PageName, True)
        stb.Append(jqbt.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        stb.Append("<br>" & vbCrLf & vbCrLf)

        Return stb.ToString
    End Function

#End Region
End Class
End Namespace
