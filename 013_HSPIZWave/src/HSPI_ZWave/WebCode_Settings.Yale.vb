' Builds the Yale lock section of a Z-Wave device settings page by appending HTML table rows to a
' caller-supplied StringBuilder. For each lock setting, the method reads the current value with a
' Configuration Get using a fixed parameter number. It then writes a description, a Set button and
' a dropdown preset to that value. When the read fails or post_error is set, it adds a red warning
' row. With Rube set, no device is queried, so only the descriptions and buttons appear. The
' shared iTR field is flipped after every setting block it emits.
Imports Newtonsoft.Json
Imports System.Text
Imports System.Threading
Imports System.Web

Imports HomeSeerAPI
Imports Scheduler
Imports System.Drawing

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Parameters read, in order: 8 (operating mode), 1 (audio), 5 (language, product types 1 and 2
    ''' only), 2 (auto re-lock), 3 (re-lock time, only when parameter 2 is above zero), 4
    ''' (wrong-code limit) and 7 (shutdown period). current_parm_val is ByRef and is overwritten by
    ''' each read, so the caller sees the value of the last successful read. DidConfig is set True
    ''' whenever the section emits a setting.
    ''' </summary>
    Private Sub ModDevice_ZWave_Yale(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, _
                                 ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, _
                                 ByVal PageName As String, Optional ByVal Rube As Boolean = False)

        ' Result of the latest Configuration Get, reused for every parameter block below; it
        ' decides whether a dropdown or a warning row is written.
        Dim got_ok As Boolean
        Dim ts As TimeSpan
        ' One dropdown variable is reused for every setting; each block assigns a new instance
        ' before adding items.
        Dim comboBox As clsJQuery.jqDropList = Nothing
        Dim parmSizeActual As Byte
        Dim is_extended As Boolean

        ' In Rube mode no request is sent, and the read is treated as failed so no dropdown is
        ' built.
        If Rube Then
            got_ok = False
        Else
            ' Parameter 8 holds the operating mode; on success current_parm_val and parmSizeActual
            ' receive the value and its byte size.
            got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 8, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
        End If
        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8) & "This setting determines the operating mode for the lock.")
        st.Append("<br>" & vbNewLine & HTML_StartFont("#FF0000"))
        st.Append("Be advised that changing this setting can result in you being unable to enter")
        st.Append(" the home without the door key.</font><br>" & vbNewLine)
        st.Append(AddNBSP(5) & "Vacation Mode: ALL USER codes are disabled.<br>" & vbNewLine)
        st.Append(AddNBSP(5) & "Privacy Mode: ALL codes are disabled and Z-Wave lock/unlock is disabled.")

        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        ' The button name set_yale_operating and the dropdown name yale_operating are the form
        ' fields a post handler reads to write parameter 8 back.
        st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_operating", "Set", PageName) & "</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If got_ok Then
            current_parm_val = CITB(current_parm_val)
            comboBox = New clsJQuery.jqDropList("yale_operating", PageName, False)
            ' Any value outside 1 to 2 selects Normal, so an unexpected reading such as 5 displays
            ' as Normal Mode rather than leaving nothing selected.
            comboBox.AddItem("Normal Mode", "0", (current_parm_val < 1 Or current_parm_val > 2))
            comboBox.AddItem("Vacation Mode", "1", (current_parm_val = 1))
            comboBox.AddItem("Privacy Mode", "2", (current_parm_val = 2))
            st.Append("Operating Mode:" & comboBox.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)

        If Not Rube Then

            ' there's no response.  Let the user know why.
            If Not got_ok Or post_error Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                          "the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>" & "</tr>" & vbNewLine)
            End If

        End If

        ' Flips iTR between its two values once per setting block.
        iTR = iTR Xor 1

        ' now do audio
        DidConfig = True
        If Rube Then
            got_ok = False
        Else
            ' Parameter 1 is the audio mode; the same current_parm_val is reused, so the
            ' operating-mode value is no longer available after this point.
            got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
        End If
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8) & "This setting sets the audio mode for the lock.")
        st.Append("</td>" & "</tr>" & vbNewLine)
        st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_audio", "Set", PageName) & "</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If got_ok Then
            current_parm_val = CITB(current_parm_val)
            comboBox = New clsJQuery.jqDropList("yale_audio", PageName, False)

            ' Product types 1 and 2 get three audio levels. Readings 0 or 1 select Silent, 2
            ' selects Low, and anything above 2 selects High.
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 Or zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                comboBox.AddItem("Silent", "1", (current_parm_val < 2))
                comboBox.AddItem("Low", "2", (current_parm_val = 2))
                comboBox.AddItem("High", "3", (current_parm_val > 2))
            Else
                ' Other product types offer only On (posts 3) or Off (posts 1). Only a reading of
                ' exactly 1 shows Off, so readings 2 and 3 both show On.
                comboBox.AddItem("On", "3", (Not current_parm_val = 1))
                comboBox.AddItem("Off", "1", (current_parm_val = 1))
            End If

            st.Append("Audio Mode:" & comboBox.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)

        If Not Rube Then

            ' there's no response.  Let the user know why.
            If Not got_ok Or post_error Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                          "the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>" & "</tr>" & vbNewLine)
            End If
        End If

        iTR = iTR Xor 1

        ' The language row is omitted entirely for other product types, so iTR is not flipped for
        ' it.
        If zd.ZWRoot.Manufacturer_Prod_Type = 1 Or zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
            ' only these product types have language
            If Rube Then
                got_ok = False
            Else
                got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 5, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
            End If
            If got_ok Then
                current_parm_val = CITB(current_parm_val)
            End If
            DidConfig = True
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8) & "This setting selects the language for the lock.")
            st.Append("</td>" & "</tr>" & vbNewLine)
            st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_lang", "Set", PageName) & "</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            ' The dropdown object is created even when the read fails, but Build is only called on
            ' success, so a failed read renders an empty cell.
            comboBox = New clsJQuery.jqDropList("yale_lang", PageName, False)
            If got_ok Then
                current_parm_val = CITB(current_parm_val)
                ' Values below 2 select English and values above 2 select Spanish, so every
                ' reading maps to one of the three entries.
                comboBox.AddItem("English", "1", (current_parm_val < 2))
                comboBox.AddItem("French", "2", (current_parm_val = 2))
                comboBox.AddItem("Spanish", "3", (current_parm_val > 2))
                st.Append("Language:" & comboBox.Build())
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If Not Rube Then
                ' there's no response.  Let the user know why.
                If Not got_ok Or post_error Then
                    st.Append(HTML_StartRow)
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                              "the lock is powered, communicating and operating properly.</font>")
                    st.Append("</td>" & "</tr>" & vbNewLine)
                End If
            End If

            iTR = iTR Xor 1

        End If

        ' now do auto-lock
        If Rube Then
            got_ok = False
        Else
            ' Parameter 2 is the auto re-lock switch.
            got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
        End If
        If got_ok Then
            current_parm_val = CITB(current_parm_val)
        End If
        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8) & "This setting enables or disables the 'Auto Re-lock' feature.")
        st.Append("</td>" & "</tr>" & vbNewLine)
        st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_autolock", "Set", PageName) & "</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If got_ok Then
            current_parm_val = CITB(current_parm_val)
            comboBox = New clsJQuery.jqDropList("yale_autolock", PageName, False)
            ' Zero or below shows OFF and any positive reading shows ON. ON posts 255, so a device
            ' reading of 1 still displays as ON.
            comboBox.AddItem("OFF", "0", (current_parm_val < 1))
            comboBox.AddItem("ON", "255", (current_parm_val > 0))

            st.Append("Autolock Mode:" & comboBox.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)

        If Not Rube Then
            ' there's no response.  Let the user know why.
            If Not got_ok Or post_error Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                          "the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>" & "</tr>" & vbNewLine)
            End If
        End If

        iTR = iTR Xor 1

        ' The re-lock time row depends on auto re-lock being enabled, so parameter 2 is read again
        ' here to decide whether to show it.
        is_extended = False
        If Rube Then
            got_ok = False
        Else
            got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
            If got_ok Then current_parm_val = CITB(current_parm_val)
            ' is_extended stays False in Rube mode or when the read fails, so the time row is
            ' hidden in both cases.
            If got_ok And current_parm_val > 0 Then is_extended = True
        End If
        If is_extended Then
            If Rube Then
                got_ok = False
            Else
                ' Parameter 3 holds the re-lock delay in seconds.
                got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
            End If
            DidConfig = True
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8) & "This setting determines the amount of time after the lock is unlocked, until")
            st.Append(" the automatic re-lock feture will cause the door to be re-locked.")
            st.Append("</td>" & "</tr>" & vbNewLine)
            st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_autolocktime", "Set", PageName) & "</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If got_ok Then
                current_parm_val = CITB(current_parm_val)
                comboBox = New clsJQuery.jqDropList("yale_autolocktime", PageName, False)
                ts = New TimeSpan(0, 0, 5)
                ' The dropdown covers 5 to 255 seconds, each labelled through FormatTimeSpan. The
                ' 5-second entry is always passed True as its selected flag, while 6 to 255 are
                ' flagged only when equal to the reading. For example, a reading of 30 flags both
                ' 5 and 30.
                comboBox.AddItem(FormatTimeSpan(ts, True, True), "5", True)
                For i As Integer = 6 To 255
                    ts = New TimeSpan(0, 0, i)
                    comboBox.AddItem(FormatTimeSpan(ts, True, True), i.ToString, (current_parm_val = i))
                Next
                st.Append("Autolock Time:" & comboBox.Build())
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If Not Rube Then
                ' there's no response.  Let the user know why.
                If Not got_ok Or post_error Then
                    st.Append(HTML_StartRow)
                    st.Append(HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                              "the lock is powered, communicating and operating properly.</font>")
                    st.Append("</td>" & "</tr>" & vbNewLine)
                End If
            End If

            iTR = iTR Xor 1

        End If

        ' now tamper
        If Rube Then
            got_ok = False
        Else
            ' Parameter 4 is the number of wrong keypad entries allowed before the tamper alarm
            ' and shutdown.
            got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 4, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
        End If
        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8) & "This setting determines how many times a wrong code can be " & _
                      "entered on the")
        st.Append(" keypad before the lock will send a TAMPER ALARM and will go into its")
        st.Append(" shutdown mode where the lock will be disabled for a period of time.")
        st.Append("</td>" & "</tr>" & vbNewLine)
        st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_wrongcode", "Set", PageName) & "</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If got_ok Then
            current_parm_val = CITB(current_parm_val)
            comboBox = New clsJQuery.jqDropList("yale_wrongcode", PageName, False)
            ' Once is always passed True; Twice to Seven Times are flagged only on an exact match,
            ' so a reading of 3 flags both Once and Three Times.
            comboBox.AddItem("Once", "1", True)
            comboBox.AddItem("Twice", "2", (current_parm_val = 2))
            comboBox.AddItem("Three Times", "3", (current_parm_val = 3))
            comboBox.AddItem("Four Times", "4", (current_parm_val = 4))
            comboBox.AddItem("Five Times", "5", (current_parm_val = 5))
            comboBox.AddItem("Six Times", "6", (current_parm_val = 6))
            comboBox.AddItem("Seven Times", "7", (current_parm_val = 7))
            st.Append("Tamper Threshold:" & comboBox.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        If Not Rube Then

            ' there's no response.  Let the user know why.
            If Not got_ok Or post_error Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                          "the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>" & "</tr>" & vbNewLine)
            End If

        End If

        iTR = iTR Xor 1

        If Rube Then
            got_ok = False
        Else
            ' Parameter 7 is the shutdown period after the wrong-code limit is reached, in
            ' seconds.
            got_ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 7, current_parm_val, parmSizeActual, zd.ZWData.CommandClass_Instance)
        End If
        DidConfig = True
        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8) & "This setting determines the amount of time after the wrong code limit has been reached, until")
        st.Append(" the shutdown period ends and the lock will resume normal operation.")
        st.Append("</td>" & "</tr>" & vbNewLine)
        st.Append(HTML_StartCell("tablecell") & FormButton("set_yale_shutdowntime", "Set", PageName) & "</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If got_ok Then
            current_parm_val = CITB(current_parm_val)
            comboBox = New clsJQuery.jqDropList("yale_shutdowntime", PageName, False)
            ' Offers every period from 1 to 255 seconds, each formatted as a time span for the
            ' label while the seconds count is posted as the value.
            For i As Integer = 1 To 255
                ts = New TimeSpan(0, 0, i)
                ' A reading of 0 has no entry of its own, so it is shown as 120 seconds; any other
                ' reading from 1 to 255 selects its matching entry, and readings above 255 select
                ' nothing.
                If i = 120 And current_parm_val = 0 Then
                    comboBox.AddItem(FormatTimeSpan(ts, True, True), i.ToString, True)
                Else
                    comboBox.AddItem(FormatTimeSpan(ts, True, True), i.ToString, (current_parm_val = i))
                End If
            Next
            st.Append("Tamper Lockout Period:" & comboBox.Build())
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        If Not Rube Then

            ' there's no response.  Let the user know why.
            If Not got_ok Or post_error Then
                st.Append(HTML_StartRow)
                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure " & _
                          "the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>" & "</tr>" & vbNewLine)
            End If
        End If

        ' Final flip for the shutdown block. The number of flips in this method depends on product
        ' type and on whether auto re-lock is on, so the iTR value left for the caller varies.
        iTR = iTR Xor 1

    End Sub

End Class
End Namespace
