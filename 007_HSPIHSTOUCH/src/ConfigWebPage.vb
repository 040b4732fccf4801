' Builds and processes the plugin's configuration web page, which edits general settings,
' credentials for auto-discovered cameras, and a list of manually defined cameras whose snapshot
' and pan/tilt URLs are stored in the plugin INI file. GetPagePlugin renders form controls whose
' ids combine a field prefix with the hex-encoded camera name. postBackProc parses the posted form
' data, splits each key back into prefix and decoded name, and writes the value to the matching
' INI key. The INI file is the state both methods share. Each method calls
' ManualCameraAccess.LoadCameras so the in-memory manual camera list matches the INI after changes
' and before rendering, and postbacks queue REFRESH commands so the browser rebuilds the page
' after names, the camera set or the discovery flag change.
Option Strict On

Imports System.Text
Imports System.Web
Imports System.Collections.Specialized
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

''' <summary>
''' Page builder for the configuration page. The inherited pageCommands collection carries client
''' actions (popmessage, REFRESH) out of the postback handler, and the inherited AddHeader, AddBody
''' and AddFooter calls assemble the HTML in GetPagePlugin.
''' </summary>
Public Class ConfigWebPage
    Inherits clsPageBuilder


    ''' <summary>
    ''' The page name goes to the base builder unchanged; GetPagePlugin receives its own pageName
    ''' argument and uses that to register its controls.
    ''' </summary>
    Public Sub New(pagename As String)
        MyBase.New(pagename)

    End Sub
    ''' <summary>
    ''' Handle postbacks from the configuration page
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        Dim parts As Collections.Specialized.NameValueCollection
        parts = HttpUtility.ParseQueryString(data)

        ' With nothing parsed the handler defers straight to the base postback without touching
        ' any setting.
        If parts Is Nothing Then
            Return MyBase.postBackProc(page, data, user, userRights)
        End If
        If parts("id") = "add_cam" Then
            ' add a new camera here

            If Util.hs.GetINISetting("Manual Cameras", "url_UnNamed", "", "hspi_HSTouch.ini") <> "" Then
                ' Only a message is queued here; nothing is written, so the user must rename the
                ' existing UnNamed camera before another can be added.
                pageCommands.Add("popmessage", "Cannot add a new camera, a camera named ""UnNamed"" already exists, rename that camera first.")
            Else
                Util.hs.SaveINISetting("Manual Cameras", "url_UnNamed", "http://", "hspi_HSTouch.ini")
                ' Reloading right after the write puts the new entry into the in-memory list
                ' before the REFRESH redraws the page.
                HST_Server.ManualCameraAccess.LoadCameras()
            End If
            ' update our config to refresh with new names
            pageCommands.Add("REFRESH", "TRUE")
        End If

        ' Every posted key is tested against each prefix below independently, and only the refused
        ' rename leaves an iteration early, so the prefixes must not overlap. For instance url_
        ' does not match urlpanrightstart_ because the fourth character differs. Values are
        ' trimmed here, so leading or trailing spaces from these fields never reach the INI file.
        For i As Integer = 0 To parts.Count - 1
            Dim parm As String = parts.GetKey(i)

            ' GetKey returns Nothing for a segment posted without a name, such as a bare abc in
            ' the data; such entries cannot map to a setting and are skipped.
            If parm Is Nothing Then Continue For
            Dim value As String = parts(parm).Trim()

            ' A cam_ field carries the camera's current name hex-encoded in its key and the
            ' desired name as its value. Renaming therefore means moving all nine INI keys from
            ' the decoded old name to the posted new name; Substring(4) drops the four-character
            ' prefix.
            If parm.StartsWith("cam_") Then
                Dim camName As String = parm.Substring(4)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camNameNew As String = value
                ' The duplicate test is skipped when the old and new names match ignoring case, so
                ' an unchanged name or a case-only change such as garage to Garage always
                ' proceeds. Otherwise an existing non-empty url_ entry for the new name blocks the
                ' rename and leaves every key as it was.
                If Not String.Equals(camNameNew, camNameN, StringComparison.OrdinalIgnoreCase) AndAlso Util.hs.GetINISetting("Manual Cameras", "url_" & camNameNew, "", "hspi_HSTouch.ini") <> "" Then
                    pageCommands.Add("popmessage", "Cannot rename camera, a camera named """ & camNameNew & """ already exists.")
                    pageCommands.Add("REFRESH", "TRUE")
                    Continue For
                End If
                ' All nine values are read before anything is erased, because erasing first would
                ' lose them; the copies are then written under the new name.
                Dim cam_url1 = Util.hs.GetINISetting("Manual Cameras", "url_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpanrightstart As String = Util.hs.GetINISetting("Manual Cameras", "urlpanrightstart_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpanrightstop As String = Util.hs.GetINISetting("Manual Cameras", "urlpanrightstop_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpanleftstart As String = Util.hs.GetINISetting("Manual Cameras", "urlpanleftstart_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpanleftstop As String = Util.hs.GetINISetting("Manual Cameras", "urlpanleftstop_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpanupstart As String = Util.hs.GetINISetting("Manual Cameras", "urlpanupstart_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpanupstop As String = Util.hs.GetINISetting("Manual Cameras", "urlpanupstop_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpandownstart As String = Util.hs.GetINISetting("Manual Cameras", "urlpandownstart_" & camNameN, "", "hspi_HSTouch.ini")
                Dim cam_urlpandownstop As String = Util.hs.GetINISetting("Manual Cameras", "urlpandownstop_" & camNameN, "", "hspi_HSTouch.ini")

                ' erase old
                Util.hs.SaveINISetting("Manual Cameras", "url_" & camNameN, "", "hspi_HSTouch.ini")
                ' Blanking is how entries are removed throughout this handler: lookups default to
                ' an empty string, so an empty key reads the same as a missing one.
                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstop_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstop_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstop_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstop_" & camNameN, "", "hspi_HSTouch.ini")

                ' save the name
                Util.hs.SaveINISetting("Manual Cameras", "url_" & camNameNew, cam_url1, "hspi_HSTouch.ini")
                ' When the new name equals the old one, the blanks just written are immediately
                ' overwritten with the saved values, so an unchanged name field only rewrites
                ' identical data.
                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstart_" & camNameNew, cam_urlpanrightstart, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstop_" & camNameNew, cam_urlpanrightstop, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstart_" & camNameNew, cam_urlpanleftstart, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstop_" & camNameNew, cam_urlpanleftstop, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstart_" & camNameNew, cam_urlpanupstart, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstop_" & camNameNew, cam_urlpanupstop, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstart_" & camNameNew, cam_urlpandownstart, "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstop_" & camNameNew, cam_urlpandownstop, "hspi_HSTouch.ini")


                ' update our config to refresh with new names
                pageCommands.Add("REFRESH", "TRUE")
            End If

            ' url_ and the eight pan/tilt prefixes share one shape: the text after the first
            ' underscore is the hex-encoded camera name, which is decoded and used to rebuild the
            ' INI key. For urlpanupstop_<hex>, IndexOf finds the underscore at index 12, so
            ' Substring(13) yields <hex>. This relies on none of the prefixes containing an
            ' underscore before their last character.
            If parm.StartsWith("url_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                ' Only this one key is written, and the camera's other keys keep their stored
                ' values.
                Util.hs.SaveINISetting("Manual Cameras", "url_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            ' Same pattern as url_, for the pan-right start URL; the seven blocks that follow
            ' differ only in prefix and INI key.
            If parm.StartsWith("urlpanrightstart_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstart_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            If parm.StartsWith("urlpanrightstop_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstop_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            If parm.StartsWith("urlpanleftstart_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstart_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            If parm.StartsWith("urlpanleftstop_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstop_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            If parm.StartsWith("urlpanupstart_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstart_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            If parm.StartsWith("urlpanupstop_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstop_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            If parm.StartsWith("urlpandownstart_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstart_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
            ' Last of the pan/tilt prefixes; like the others it writes only when its key was
            ' posted.
            If parm.StartsWith("urlpandownstop_") Then
                Dim camName As String = parm.Substring(parm.IndexOf("_") + 1)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstop_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If

            ' Deletion is accepted in two shapes: a key named del_<hex>, or an id field whose
            ' value is del_<hex>. The If expression picks whichever string holds the del_ text
            ' before Substring(4) strips it.
            If parm.StartsWith("del_") OrElse (parm = "id" AndAlso value.StartsWith("del_")) Then
                Dim camName As String = If(parm = "id", value, parm).Substring(4)
                Dim camNameN As String = Util.DecodeHex(camName)
                ' All nine manual-camera keys are blanked, which lookups and the duplicate checks
                ' treat as absence. The user_ and pass_ keys in the Cameras section are separate
                ' and are left as they are.
                Util.hs.SaveINISetting("Manual Cameras", "url_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanrightstop_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanleftstop_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpanupstop_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstart_" & camNameN, "", "hspi_HSTouch.ini")
                Util.hs.SaveINISetting("Manual Cameras", "urlpandownstop_" & camNameN, "", "hspi_HSTouch.ini")
                ' update our config to refresh with new names
                HST_Server.ManualCameraAccess.LoadCameras()
                ' The LoadCameras call just before this rebuilds the list at once, so the rest of
                ' this postback sees the camera as gone.
                pageCommands.Add("REFRESH", "TRUE")
            End If

            ' user_ and pass_ fields belong to discovered cameras. They go to the Cameras section
            ' rather than Manual Cameras, keyed by the decoded name, and GetPagePlugin reads the
            ' same user_<name> and pass_<name> keys to prefill its boxes. Substring(5) drops the
            ' five-character prefix.
            If parm.StartsWith("user_") Then
                Dim camName As String = parm.Substring(5)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Cameras", "user_" & camNameN, camValue, "hspi_HSTouch.ini")
            End If
            If parm.StartsWith("pass_") Then
                Dim camName As String = parm.Substring(5)
                Dim camNameN As String = Util.DecodeHex(camName)
                Dim camValue As String = value

                Util.hs.SaveINISetting("Cameras", "pass_" & camNameN, camValue, "hspi_HSTouch.ini")

            End If
        Next

        ' Each checkbox posts the literal string checked or unchecked. When its key is absent,
        ' neither test matches and the global keeps its current value. Changing auto-discover
        ' queues a REFRESH because the discovered-camera table is listed only while the flag is
        ' on.
        If parts("gFoscamDiscover") = "checked" Then
            gFoscamDiscover = True
            pageCommands.Add("REFRESH", "TRUE")
        End If
        If parts("gFoscamDiscover") = "unchecked" Then
            gFoscamDiscover = False
            pageCommands.Add("REFRESH", "TRUE")
        End If
        ' The logging flags change nothing in the page layout, so they queue no refresh.
        If parts("detailed_logging") = "checked" Then
            gDebug = True
        End If
        If parts("detailed_logging") = "unchecked" Then
            gDebug = False
        End If

        If parts("log_to_file") = "checked" Then
            gDebugToFile = True
        End If
        If parts("log_to_file") = "unchecked" Then
            gDebugToFile = False
        End If


        ' The three flags are saved on every postback, whatever field triggered it, so afterwards
        ' the INI copy matches the in-memory globals. The page reads them back with CBool, which
        ' accepts the True or False text that Boolean.ToString produces.
        Util.hs.SaveINISetting("Settings", "gFoscamDiscover", gFoscamDiscover.ToString, "hspi_HSTouch.ini")
        Util.hs.SaveINISetting("Settings", "Debug", gDebug.ToString, "hspi_HSTouch.ini")
        Util.hs.SaveINISetting("Settings", "DebugToFile", gDebugToFile.ToString, "hspi_HSTouch.ini")


        ' Free-text settings are written only when their key was posted, so a postback from
        ' another field does not blank them. Unlike the loop values, they are stored untrimmed.
        If parts("api_key") IsNot Nothing Then
            Util.hs.SaveINISetting("Settings", "weatherapikey", parts("api_key"), "hspi_HSTouch.ini")
        End If
        If parts("screen_passcode") IsNot Nothing Then
            Util.hs.SaveINISetting("Settings", "screenpasscode", parts("screen_passcode"), "hspi_HSTouch.ini")
        End If
        If parts("speakeruser") IsNot Nothing Then
            Util.hs.SaveINISetting("Settings", "speakeruser", parts("speakeruser"), "hspi_HSTouch.ini")
        End If
        If parts("speakerpass") IsNot Nothing Then
            Util.hs.SaveINISetting("Settings", "speakerpass", parts("speakerpass"), "hspi_HSTouch.ini")
        End If


        ' Reloading after all writes keeps the in-memory manual camera list consistent with the
        ' renames, URL edits and deletions made by this postback.
        HST_Server.ManualCameraAccess.LoadCameras()

        ' The base handler runs last, after pageCommands has been filled, and its result becomes
        ' this method's return value.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Renders the whole page as an HTML string, with general settings, speaker login, discovered
    ''' cameras and manual cameras each in its own table. Control ids use the same prefixes
    ''' postBackProc parses, and camera names pass through Util.EncodeHex so any characters in a
    ''' name survive as a form key; the postback reverses this with Util.DecodeHex. Any exception is
    ''' caught and returned as a short error text in place of the page.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String

        Dim stb As New StringBuilder

        Try


            ' Reset runs before any header or body content is added, so this build starts from the
            ' base builder's initial state.
            Me.reset()

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
            End If


            Me.AddHeader(Util.hs.GetPageHeader(pageName, "HSTouch Configuration", "", "", False, True, False, False, False))

            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))

            ' a message area for error messages from jquery ajax postback (optional, only needed if using AJAX calls to get data)
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd())


            Dim dbtxt As Scheduler.clsJQuery.jqTextBox
            Dim delbutton As Scheduler.clsJQuery.jqButton
            Dim cb As Scheduler.clsJQuery.jqCheckBox
            Dim cb2 As Scheduler.clsJQuery.jqCheckBox

            ' Tables are built from Util opening helpers plus literal closing tags, so every
            ' StartCell needs a matching </td> and every StartRow a </tr> to keep the markup
            ' balanced.
            stb.Append(Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))


            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tableheader", 1))
            stb.Append("General Settings")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tableheader", 1))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' screen passcode
            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1, Util.HTML_Align.LEFT, , , "width:275px"))
            stb.Append("Default passcode for locked screens:")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            ' The passcode box is a password input prefilled with the stored value; its id
            ' screen_passcode is the key postBackProc saves as screenpasscode.
            Dim currpass As String = Util.hs.GetINISetting("Settings", "screenpasscode", "", "hspi_HSTouch.ini")
            Dim dbx As Scheduler.clsJQuery.jqTextBox = New Scheduler.clsJQuery.jqTextBox("screen_passcode", "password", currpass, pageName, 10, False)
            stb.Append(dbx.Build())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            ' Weather api key
            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            stb.Append("Weather API key:")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            Dim currkey As String = Util.hs.GetINISetting("Settings", "weatherapikey", "", "hspi_HSTouch.ini")
            ' The id api_key maps to the weatherapikey setting in postBackProc; only this box sets
            ' a dialog caption.
            Dim dbz As Scheduler.clsJQuery.jqTextBox = New Scheduler.clsJQuery.jqTextBox("api_key", "text", currkey, pageName, 40, False)
            dbz.dialogCaption = "Enter API key"
            stb.Append(dbz.Build() & "(default projects use www.worldweatheronline.com)")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            ' detailed logging
            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            stb.Append("detailed_logging:")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            ' The id detailed_logging matches the checked and unchecked handling in postBackProc,
            ' which stores the flag under Debug.
            cb = New Scheduler.clsJQuery.jqCheckBox("detailed_logging", "", pageName, True, False)
            Try
                ' An empty or non-Boolean Debug value makes CBool throw, and the empty Catch then
                ' leaves the checkbox in its constructed state.
                cb.checked = CBool(Util.hs.GetINISetting("Settings", "Debug", "", "hspi_HSTouch.ini"))
            Catch ex As Exception

            End Try

            stb.Append(cb.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' log to file
            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            stb.Append("Log to file ""Logs\HSTouch_Server.log"":")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            ' The same variable can be reused because the previous checkbox's HTML has already
            ' been appended through Build.
            cb = New Scheduler.clsJQuery.jqCheckBox("log_to_file", "", pageName, True, False)
            Try
                cb.checked = CBool(Util.hs.GetINISetting("Settings", "DebugToFile", "", "hspi_HSTouch.ini"))
            Catch ex As Exception

            End Try

            stb.Append(cb.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append("</table>" & vbCrLf)


            ' Speaker stuff here
            stb.Append(Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))

            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tableheader", 5))
            stb.Append("Speaker Client Emulation")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            stb.Append("Speaker Login Username:")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            ' When the INI has no speakeruser or speakerpass entry, these boxes show the literal
            ' text default.
            dbtxt = New Scheduler.clsJQuery.jqTextBox("speakeruser", "text", Util.hs.GetINISetting("Settings", "speakeruser", "default", "hspi_HSTouch.ini"), pageName, 10, False)
            stb.Append(dbtxt.Build())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            stb.Append("Speaker Login Password:")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 1))
            Dim dbtxt2 As Scheduler.clsJQuery.jqTextBox
            dbtxt2 = New Scheduler.clsJQuery.jqTextBox("speakerpass", "password", Util.hs.GetINISetting("Settings", "speakerpass", "default", "hspi_HSTouch.ini"), pageName, 10, False)
            stb.Append(dbtxt2.Build())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' close speaker setting table
            stb.Append("</table>" & vbCrLf)

            ' start auto camera settings table
            stb.Append(Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))


            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tableheader", 5))
            stb.Append("Auto Camera Setup")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            ' Auto discover foscam cameras
            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecell", 1, Util.HTML_Align.LEFT, , , "width:275px"))
            stb.Append("Auto Discover Foscam Cameras")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecell", 5))
            ' This checkbox reflects the in-memory global, while the two logging boxes above read
            ' their state from the INI.
            cb2 = New Scheduler.clsJQuery.jqCheckBox("gFoscamDiscover", "", pageName, True, False)

            Try
                cb2.checked = gFoscamDiscover
            Catch ex As Exception

            End Try

            stb.Append(cb2.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' With discovery off, one row of five empty column cells stands in for the list. With
            ' it on, a header row and one row per discovered camera follow.
            If gFoscamDiscover = False Then


                ' our first row
                stb.Append(Util.HTML_StartRow())
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            Else

                ' this shows all of our camDesc 

                stb.Append(Util.HTML_StartRow())
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("Camera Name")
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("Model")
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("IP Address")
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("Username")
                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecolumn", 1))
                stb.Append("Password")
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

                ' The discovered list is read while holding its SyncRoot lock, so code taking the
                ' same lock cannot change it mid-loop. GetByIndex walks it in index order, and
                ' Nothing entries are skipped.
                SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
                    For i = 0 To HST_Server.FoscamAccess.CamList.Count - 1
                        Dim kv As FoscamFinder.CamDesc = DirectCast(HST_Server.FoscamAccess.CamList.GetByIndex(i), FoscamFinder.CamDesc)
                        If kv Is Nothing Then Continue For


                        stb.Append(Util.HTML_StartRow())
                        stb.Append(Util.HTML_StartCell("tablecell", 1))
                        stb.Append(kv.CamName)
                        stb.Append("</td>")
                        stb.Append(Util.HTML_StartCell("tablecell", 1))
                        stb.Append(kv.CamModel.ToString())
                        stb.Append("</td>")
                        stb.Append(Util.HTML_StartCell("tablecell", 1))
                        stb.Append(kv.CamIP)
                        stb.Append("</td>")

                        stb.Append(Util.HTML_StartCell("tablecell", 1))
                        ' The boxes are named from the encoded name but prefilled from INI keys
                        ' built with the raw name, matching postBackProc, which decodes the name
                        ' before saving.
                        dbtxt = New Scheduler.clsJQuery.jqTextBox("user_" & Util.EncodeHex(kv.CamName), "text", Util.hs.GetINISetting("Cameras", "user_" & kv.CamName, "", "hspi_HSTouch.ini"), pageName, 20, False)

                        stb.Append(dbtxt.Build())
                        stb.Append("</td>")

                        stb.Append(Util.HTML_StartCell("tablecell", 1))
                        dbtxt = New Scheduler.clsJQuery.jqTextBox("pass_" & Util.EncodeHex(kv.CamName), "password", Util.hs.GetINISetting("Cameras", "pass_" & kv.CamName, "", "hspi_HSTouch.ini"), pageName, 20, False)
                        stb.Append(dbtxt.Build())
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)

                    Next
                End SyncLock
            End If

            ' close table
            stb.Append("</table>" & vbCrLf)

            ' update our list of cameras
            HST_Server.ManualCameraAccess.LoadCameras()

            ' build the manual camera setup table

            stb.Append(Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))

            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tableheader", 3))
            stb.Append("Manual Camera Setup   ")

            ' The button id add_cam is the value postBackProc compares against the posted id field
            ' before it processes any other key.
            Dim addbutton = New Scheduler.clsJQuery.jqButton("add_cam", "", pageName, False)
            addbutton.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            addbutton.toolTip = "Add a new camera"

            stb.Append(addbutton.Build)

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            ' our first row

            stb.Append(Util.HTML_StartRow())
            stb.Append(Util.HTML_StartCell("tablecolumn", 1))
            stb.Append("Camera Name")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecolumn", 1))
            stb.Append("URL's")
            stb.Append("</td>")
            stb.Append(Util.HTML_StartCell("tablecolumn", 1))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            ' loop thru all the manual cameras, add a row for each

            For i = 0 To HST_Server.ManualCameraAccess.CamList.Count - 1
                ' Rows come from the in-memory list reloaded just above, so the boxes show what
                ' the INI holds at this moment.
                Dim kv As ManualCamera.CamDescManual = DirectCast(HST_Server.ManualCameraAccess.CamList.GetByIndex(i), ManualCamera.CamDescManual)
                If kv Is Nothing Then Continue For


                stb.Append(Util.HTML_StartRow())

                stb.Append(Util.HTML_StartCell("tablecell", 1))
                ' The name box's id carries the encoded current name while its value is the
                ' editable name; postBackProc treats a posted value that differs from the decoded
                ' id as a rename.
                dbtxt = New Scheduler.clsJQuery.jqTextBox("cam_" & Util.EncodeHex(kv.CamName), "text", kv.CamName, pageName, 20, False)
                stb.Append(dbtxt.Build)

                stb.Append("</td>")
                stb.Append(Util.HTML_StartCell("tablecell", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("url_" & Util.EncodeHex(kv.CamName), "text", kv.CamURL, pageName, 100, False)
                stb.Append("SnapShot:" & dbtxt.Build())

                ' Appending the loop index makes each sliding tab id unique per row, for example
                ' campan0 and campan1.
                Dim camtab As New Scheduler.clsJQuery.jqSlidingTab("campan" & i.ToString, pageName, False)
                camtab.tab.tabName.Unselected = "Pan/Tilt Control"

                camtab.tab.tabName.Selected = "Pan/Tilt Control"

                ' The pan/tilt inputs go into a separate builder because they become the tab's
                ' content rather than cells of the outer table.
                Dim intstb As StringBuilder = New StringBuilder


                intstb.Append(Util.HTML_StartTable())


                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Right Start:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                ' The eight pan/tilt box ids use the prefixes postBackProc tests, so each box maps
                ' back to exactly one INI key of this camera.
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpanrightstart_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanRightStart, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Right Stop:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpanrightstop_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanRightStop, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Left Start:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpanleftstart_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanLeftStart, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Left Stop:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpanleftstop_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanLeftStop, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Up Start:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpanupstart_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanUpStart, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Up Stop:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpanupstop_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanUpStop, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Down Start:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpandownstart_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanDownStart, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)

                intstb.Append(Util.HTML_StartRow())
                intstb.Append(Util.HTML_StartCell("", 1))
                intstb.Append("Pan Down Stop:")
                intstb.Append("</td>")
                intstb.Append(Util.HTML_StartCell("", 1))
                dbtxt = New Scheduler.clsJQuery.jqTextBox("urlpandownstop_" & Util.EncodeHex(kv.CamName), "text", kv.CamURLPanDownStop, pageName, 100, False)
                intstb.Append(dbtxt.Build())
                intstb.Append("</td>")
                intstb.Append("</tr>" & vbCrLf)


                intstb.Append("</table>" & vbCrLf)

                'add the table to the container
                camtab.tab.AddContent(intstb.ToString)


                ' Build emits the tab, with its table inside, in the URL cell after the snapshot
                ' box.
                stb.Append(camtab.Build)

                stb.Append("</td>")

                stb.Append(Util.HTML_StartCell("tablecell", 1))

                ' The delete button's id del_<hex> reaches postBackProc either as a key or as an
                ' id value, and both forms are accepted there.
                delbutton = New Scheduler.clsJQuery.jqButton("del_" & Util.EncodeHex(kv.CamName), "", pageName, False)
                delbutton.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                delbutton.toolTip = "Delete this Setting"

                stb.Append(delbutton.Build)

                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)

            Next

            stb.Append("</table>" & vbCrLf)

            ' The body is added only after every table is closed. The footer follows, and
            ' suppressDefaultFooter is set so the builder does not add its default footer
            ' alongside it.
            Me.AddBody(stb.ToString)

            Me.AddFooter(Util.hs.GetPageFooter(False))
            Me.suppressDefaultFooter = True

            ' BuildPage combines the header, body and footer added above into the returned HTML.
            Return Me.BuildPage()

        Catch ex As Exception
            ' Any failure while building, such as an unexpected entry type in a camera list making
            ' DirectCast throw, returns this one-line message instead of a partial page.
            Return "Error building page: " & ex.Message
        End Try

    End Function

End Class
