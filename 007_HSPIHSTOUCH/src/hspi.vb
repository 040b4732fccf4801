' Implements the HomeSeer plug-in interface for the HSTouch server: the host calls in for startup,
' shutdown, events, web pages and one event action type, and most real work is handed to
' HST_Server. The action is edited by ActionBuildUI, saved by ActionProcessPostUI, checked by
' ActionConfigured, summarized by ActionFormatUI and run by HandleAction. Each of these refills
' the same shared action collection from ActInfo.DataIn and reads entries whose keys combine a
' field prefix with the action's UID. InitIO must succeed before the page and event paths work,
' since it creates ConfigPage and registers callbacks. ShutdownIO clears the enabled flag so
' InitIO can run again. Triggers and conditions are left unsupported.
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI

Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IPlugInAPI
    Public OurInstanceFriendlyName As String
    ''' <summary>
    ''' Shared flag set by ShutdownIO; inside this class the name refers to this field, not to the
    ''' module-level flag of the same name.
    ''' </summary>
    Public Shared bShutDown As Boolean
    Private AlreadyDisplayedError As Boolean
    ''' <summary>
    ''' Working collection for the single action type, overwritten by each action method that
    ''' deserializes DataIn; ActionFormatUI and ActionProcessPostUI keep whatever an earlier call
    ''' left here when DataIn is Nothing.
    ''' </summary>
    Private action As New Util.action
    Private actions As New Util.hsCollection
    ''' <summary>
    ''' Page name passed to every jQuery control built for the action editor.
    ''' </summary>
    Private Const Pagename As String = "Events"
    ''' <summary>
    ''' Created by InitCommon only after InitHW succeeds; GetPagePlugin and PostBackProc forward to
    ''' it.
    ''' </summary>
    Private ConfigPage As ConfigWebPage

    ''' <summary>
    ''' Dispatches a host call by method name through reflection on this class's public methods,
    ''' passing parms as the argument array, so parms must match the target's parameter count and
    ''' types. A missing name is logged and yields Nothing. Any failure in lookup or inside the
    ''' invoked method is logged with its stack trace and also yields Nothing.
    ''' </summary>
    Public Shadows Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object Implements IPlugInAPI.PluginFunction
        Try
            Dim MI As System.Reflection.MethodInfo = Me.GetType().GetMethod(proc)

            If MI Is Nothing Then
                hs.WriteLog("HSTouch Server", "Method " & proc & " does not exist in this plugin.")
                Return Nothing
            End If
            Return MI.Invoke(Me, parms)
        Catch ex As Exception
            hs.WriteLog("HSTouch Server", "Error in PluginProc: " & ex.Message & "->" & ex.StackTrace)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a public property by name. parms is ignored, so indexed properties can't be read this
    ''' way. Nothing is returned when the name is unknown or reading throws.
    ''' </summary>
    Public Shadows Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object Implements IPlugInAPI.PluginPropertyGet
        Try
            Dim MI As System.Reflection.PropertyInfo = Me.GetType().GetProperty(proc)

            If MI Is Nothing Then
                Return Nothing
            End If
            Return MI.GetValue(Me, Nothing)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Writes a public property by name. An unknown name leaves MI as Nothing, and the resulting
    ''' exception is swallowed along with any other failure, so the caller gets no signal.
    ''' </summary>
    Public Shadows Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements IPlugInAPI.PluginPropertySet
        Try
            Dim MI As System.Reflection.PropertyInfo = Me.GetType().GetProperty(proc)
            MI.SetValue(Me, value, Nothing)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These wrappers are public members, so other code can reach the server's broadcast, client
    ''' action, restart, client list and speech functions by name through PluginFunction.
    ''' </summary>
    Sub BroadcastMessage(msg As String, duration As String, client As String)
        HST_Server.Broadcast(msg, duration, client)
    End Sub

    Sub ClientAction(action_type As Integer, destination As String, parm1 As String, parm2 As String)
        HST_Server.ClientAction(action_type, destination, parm1, parm2)
    End Sub

    Sub ThermostatChanged()
        Try
            WriteDebug("Forcing an update of thermostat data")
            ' Disabling first restarts the countdown, and the 1 ms interval makes the next tick
            ' come almost at once, which forces a thermostat refresh. Any failure is ignored.
            ThermostatUpdateTimer.Enabled = False
            ThermostatUpdateTimer.Interval = 1
            ThermostatUpdateTimer.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    Sub RestartClient(destination As String)
        HST_Server.RestartClientFromAPI(destination)
    End Sub

    Function ClientList() As SortedList
        Return HST_Server.ClientList(True)
    End Function

    Sub Speak(txt As String, destination As String)
        HST_Server.Speak(txt, destination)
    End Sub

    ''' <summary>
    ''' The getter returns a fixed value and the setter discards writes.
    ''' </summary>
    Public Property HSOwned() As String
        Get
            Return "HSENC2xp79vS13GreByWgMMXB6Lg=="
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
        Return 1
    End Function

    Public Property ActionAdvancedMode As Boolean Implements IPlugInAPI.ActionAdvancedMode
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Builds the HTML editor for the action: a type drop list, then a client list and text boxes
    ''' for that type. Saved values are read from keys of the form prefix-UID followed by sUnique.
    ''' InStr finds the prefix anywhere in the key, so the trailing sUnique from an earlier build
    ''' doesn't stop a match.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionBuildUI

        Dim uid As String = ActInfo.UID

        ' Data that fails to deserialize, or no data at all, starts the editor from an empty
        ' action so values from another action don't appear.
        If ActInfo.DataIn IsNot Nothing Then
            Try
                DeSerializeObject(ActInfo.DataIn, action)
            Catch ex As Exception
                WriteDebug("Error in ActionBuildUI: " & ex.Message)
                action = New Util.action
            End Try
        Else
            action = New Util.action
        End If


        Dim stb As New StringBuilder
        Dim client As String = ""
        Dim screen As String = ""
        Dim message As String = ""
        Dim element As String = ""
        Dim url As String = ""
        Dim duration As String = ""
        Dim stype As ActionSubType = ActionSubType.not_set

        For Each k As String In action.Keys
            If InStr(k, "HSType-" & uid, CompareMethod.Binary) > 0 Then
                ' The stored string becomes the enum value that picks the selected drop list item;
                ' for example "4" gives set_url.
                stype = Convert.ToInt32(action(k))
            ElseIf InStr(k, "client-" & uid, CompareMethod.Binary) > 0 Then
                client = action(k)
            ElseIf InStr(k, "screen-" & uid, CompareMethod.Binary) > 0 Then
                screen = action(k)
            ElseIf InStr(k, "message-" & uid, CompareMethod.Binary) > 0 Then
                message = action(k)
            ElseIf InStr(k, "element-" & uid, CompareMethod.Binary) > 0 Then
                element = action(k)
            ElseIf InStr(k, "url-" & uid, CompareMethod.Binary) > 0 Then
                url = action(k)
            ElseIf InStr(k, "duration-" & uid, CompareMethod.Binary) > 0 Then
                duration = action(k)
            End If
        Next

        ' Control ids use the same key form read above, so posted values come back under keys that
        ' ActionProcessPostUI recognizes.
        Dim dl As New clsJQuery.jqDropList("HSType-" & uid & sUnique, Pagename, True)
        dl.AddItem("(Choose an HSTouch Action)", CInt(ActionSubType.not_set), IIf(stype = ActionSubType.not_set, True, False))
        dl.AddItem("Send Message to Client(s)", CInt(ActionSubType.message), IIf(stype = ActionSubType.message, True, False))
        dl.AddItem("Display a Screen by itself", CInt(ActionSubType.screen), IIf(stype = ActionSubType.screen, True, False))
        dl.AddItem("Display a Screen on Top of Another Screen", CInt(ActionSubType.screen_top), IIf(stype = ActionSubType.screen_top, True, False))
        dl.AddItem("Close a Screen", CInt(ActionSubType.close_screen), IIf(stype = ActionSubType.close_screen, True, False))
        dl.AddItem("Set URL property of an Element", CInt(ActionSubType.set_url), IIf(stype = ActionSubType.set_url, True, False))
        dl.AddItem("Simulate a Press of an Element", CInt(ActionSubType.sim_press), IIf(stype = ActionSubType.sim_press, True, False))
        dl.AddItem("Simulate a Release of an Element", CInt(ActionSubType.sim_release), IIf(stype = ActionSubType.sim_release, True, False))

        stb.Append(dl.Build)
        stb.Append("<br>")

        ' The client list and field boxes appear only once a real type is chosen.
        If stype > ActionSubType.not_set Then
            Dim dlclients As New clsJQuery.jqDropList("client-" & uid & sUnique, Pagename, True)
            stb.Append("Client(s):")
            Dim selected As Boolean

            ' All Clients is always offered first. Each client from the server follows, with its
            ' list value used as both text and value, and the saved client string decides which
            ' entry is selected.
            If client = "All Clients" Then selected = True
            dlclients.AddItem("All Clients", "All Clients", selected)

            Dim sortedlist As SortedList = HST_Server.ClientList(True)

            If sortedlist.Count > 0 Then
                For Each Item As System.Collections.DictionaryEntry In sortedlist

                    selected = False
                    If CStr(Item.Value) = client Then selected = True
                    dlclients.AddItem(Item.Value, Item.Value, selected)
                Next
            End If
            stb.Append(dlclients.Build())

            stb.Append("<br>")

            ' Each type shows only the fields HandleAction reads for it: message and duration for
            ' messages, screen for the three screen types, element plus URL for set_url, and
            ' element alone for press and release.
            Select Case stype
                Case ActionSubType.message
                    Dim tbm As New clsJQuery.jqTextBox("message-" & uid & sUnique, "text", message, Pagename, 40, True)
                    stb.Append("Message:")
                    stb.Append(tbm.Build())
                    stb.Append("<br>")
                    stb.Append("Duration in the format 0:0:00 (hours:minutes:seconds) (0 to display until it is cleared by the user)")
                    Dim tbd As New clsJQuery.jqTextBox("duration-" & uid & sUnique, "text", duration, Pagename, 10, True)
                    stb.Append(tbd.Build())
                Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                    Dim tb As New clsJQuery.jqTextBox("screen-" & uid & sUnique, "text", screen, Pagename, 40, True)
                    stb.Append("Screen Name:" & tb.Build())
                Case ActionSubType.set_url
                    Dim tbx As New clsJQuery.jqTextBox("element-" & uid & sUnique, "text", element, Pagename, 40, True)
                    stb.Append("Element Name (Screen:Name):" & tbx.Build())
                    stb.Append("<br>")
                    Dim uri As New clsJQuery.jqTextBox("url-" & uid & sUnique, "text", url, Pagename, 40, True)
                    stb.Append("URL:" & uri.Build())
                Case ActionSubType.sim_press, ActionSubType.sim_release
                    Dim tb As New clsJQuery.jqTextBox("element-" & uid & sUnique, "text", element, Pagename, 40, True)
                    stb.Append("Element Name (Screen:Name):" & tb.Build())
            End Select

        End If


        Return stb.ToString
    End Function

    ''' <summary>
    ''' Decides whether the event editor treats the action as complete. No data, a deserialize error
    ''' or an empty collection means not configured. Otherwise each field that the chosen type needs
    ''' must be non-empty.
    ''' </summary>
    Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionConfigured
        Dim uid As String = ActInfo.UID

        If ActInfo.DataIn IsNot Nothing Then
            Try
                DeSerializeObject(ActInfo.DataIn, action)
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

        If action Is Nothing Then Return False
        If action.Keys Is Nothing Then Return False
        If action.Keys.Count = 0 Then Return False


        Dim client = ""
        Dim screen = ""
        Dim message = ""
        Dim element = ""
        Dim url = ""
        Dim duration = ""
        ' Stays 0 (not_set) when no type key is found, which the Select below treats as
        ' unconfigured.
        Dim stype As ActionSubType
        Dim configured = True

        For Each k As String In action.Keys
            If InStr(k, "client-" & uid, CompareMethod.Binary) > 0 Then
                client = action(k)
                ' An empty client or screen entry fails the check for any type whenever that key
                ' is present; for example, a message action that still carries an empty screen key
                ' returns False.
                If client = "" Then configured = False
            ElseIf InStr(k, "screen-" & uid, CompareMethod.Binary) > 0 Then
                screen = action(k)
                If screen = "" Then configured = False
            ElseIf InStr(k, "message-" & uid, CompareMethod.Binary) > 0 Then
                message = action(k)
            ElseIf InStr(k, "element-" & uid, CompareMethod.Binary) > 0 Then
                element = action(k)
            ElseIf InStr(k, "url-" & uid, CompareMethod.Binary) > 0 Then
                url = action(k)
            ElseIf InStr(k, "duration-" & uid, CompareMethod.Binary) > 0 Then
                duration = action(k)
            ElseIf InStr(k, "HSType-" & uid, CompareMethod.Binary) > 0 Then
                stype = Convert.ToInt32(action(k))
            End If
        Next

        ' A type outside the enum matches no case, so configured stays True unless a client or
        ' screen entry was empty.
        Select Case stype
            Case ActionSubType.message
                If message = "" Or client = "" Or duration = "" Then configured = False
            Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                If client = "" Or screen = "" Then configured = False
            Case ActionSubType.set_url
                If client = "" Or element = "" Or url = "" Then configured = False
            Case ActionSubType.sim_press, ActionSubType.sim_release
                If client = "" Or element = "" Then configured = False
            Case ActionSubType.not_set
                configured = False
        End Select

        Return configured

    End Function

    Public Function ActionCount() As Integer Implements HomeSeerAPI.IPlugInAPI.ActionCount
        Return 1
    End Function

    ''' <summary>
    ''' These numbers are stored as strings in the action collection and posted by the type drop
    ''' list, so renumbering would change the meaning of saved actions.
    ''' </summary>
    Private Enum ActionSubType
        not_set = 0
        message = 1
        screen = 2
        screen_top = 3
        set_url = 4
        sim_press = 5
        sim_release = 6
        close_screen = 7
    End Enum

    ''' <summary>
    ''' Produces the one-line summary shown in the event list. Keys match either the prefix-UID form
    ''' written by the editor or a form of prefix, underscore and evRef, so actions stored under
    ''' either naming are summarized. not_set or an unknown type yields an empty string. An
    ''' exception is logged and whatever text was already built is returned.
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionFormatUI
        Dim stb As New StringBuilder
        Dim client = ""
        Dim screen = ""
        Dim message = ""
        Dim element = ""
        Dim url = ""
        Dim duration = ""
        Dim uid As String = ActInfo.UID

        ' When DataIn is Nothing the collection keeps what the previous call left, and only keys
        ' carrying this UID or evRef are read from it.
        If ActInfo.DataIn IsNot Nothing Then
            Try
                DeSerializeObject(ActInfo.DataIn, action)
            Catch ex As Exception
                action = New Util.action
                WriteDebug("Error in ActionFormatUI:" & ex.Message)
            End Try
        End If

        Dim stype As ActionSubType

        Try
            For Each k As String In action.Keys
                If k.Contains("HSType-" & uid) Or k.Contains("HSType_" & ActInfo.evRef.ToString) Then
                    stype = Convert.ToInt32(action(k))
                ElseIf k.Contains("client-" & uid) Or k.Contains("client_" & ActInfo.evRef.ToString) Then
                    client = action(k)
                ElseIf k.Contains("screen-" & uid) Or k.Contains("screen_" & ActInfo.evRef.ToString) Then
                    screen = action(k)
                ElseIf k.Contains("message-" & uid) Or k.Contains("message_" & ActInfo.evRef.ToString) Then
                    message = action(k)
                ElseIf k.Contains("element-" & uid) Or k.Contains("element_" & ActInfo.evRef.ToString) Then
                    element = action(k)
                ElseIf k.Contains("url-" & uid) Or k.Contains("url_" & ActInfo.evRef.ToString) Then
                    url = action(k)
                ElseIf k.Contains("duration-" & uid) Or k.Contains("duration_" & ActInfo.evRef.ToString) Then
                    duration = action(k)
                End If
            Next
            Select Case stype
                Case ActionSubType.screen
                    stb.Append("Switch to Screen " & screen & " on client(s) " & client)
                Case ActionSubType.close_screen
                    stb.Append("Close Screen " & screen & " on client(s) " & client)
                Case ActionSubType.screen_top
                    stb.Append("Switch to Screen " & screen & " on top on client(s) " & client)
                Case ActionSubType.message
                    stb.Append("Send Message  on client(s) " & client & " for " & duration & ". Message:" & message)
                Case ActionSubType.set_url
                    stb.Append("Set Element " & element & " to url " & url & " on client(s) " & client)
                Case ActionSubType.sim_press
                    stb.Append("Simulate press on Element " & element & " on client(s) " & client)
                Case ActionSubType.sim_release
                    stb.Append("Simulate release on Element " & element & " on client(s) " & client)
            End Select
        Catch ex As Exception
            hs.WriteLog("HSTouch Server", "Error in ActionFormatUI:" & ex.Message)
        End Try
        Return stb.ToString

    End Function

    ''' <summary>
    ''' Both branches return the same name, so every action number gets it.
    ''' </summary>
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.ActionName
        Get
            If ActionNumber = 1 Then
                Return "HSTouch Actions"
            Else
                Return "HSTouch Actions"
            End If

        End Get
    End Property

    ''' <summary>
    ''' Handles the editor's postback. Each recognized posted key is added to the action collection
    ''' under its full name, the collection is serialized into DataOut, and for messages the
    ''' duration is checked. A non-empty sResult is the error the host shows; an empty one means the
    ''' post was accepted.
    ''' </summary>
    Public Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.ActionProcessPostUI

        Dim uid As String = ActInfo.UID
        Dim aResult As HomeSeerAPI.IPlugInAPI.strMultiReturn = New HomeSeerAPI.IPlugInAPI.strMultiReturn
        Dim duration = ""
        aResult.sResult = ""
        ' DataOut starts as the incoming data, so an early return leaves the stored action as it
        ' was.
        aResult.DataOut = ActInfo.DataIn
        aResult.TrigActInfo = ActInfo
        Dim stype As ActionSubType

        ' A missing or empty post returns the unchanged data with no error.
        If PostData Is Nothing Then Return aResult

        If PostData.Count < 1 Then Return aResult

        If ActInfo.DataIn IsNot Nothing Then
            Try
                DeSerializeObject(ActInfo.DataIn, action)
            Catch ex As Exception
                action = New Util.action
            End Try
        End If


        Try
            For Each pkey As String In PostData.Keys
                If pkey Is Nothing Then Continue For

                If String.IsNullOrEmpty(pkey.Trim) Then Continue For

                ' check for Type
                If pkey.Contains("HSType-" & uid) Or pkey.Contains("HSType_" & ActInfo.evRef.ToString) Then
                    ' The posted value is stored under the posted key and read back, so the type
                    ' and duration used below are the ones just posted.
                    action.Add(PostData(pkey), pkey)
                    stype = Convert.ToInt32(action(pkey))
                ElseIf pkey.Contains("duration-" & uid) Or pkey.Contains("duration_" & ActInfo.evRef.ToString) Then
                    action.Add(PostData(pkey), pkey)
                    duration = action(pkey)
                ElseIf pkey.Contains("client-" & uid) Or pkey.Contains("client_" & ActInfo.evRef.ToString) Then
                    action.Add(PostData(pkey), pkey)
                ElseIf pkey.Contains("screen-" & uid) Or pkey.Contains("screen_" & ActInfo.evRef.ToString) Then
                    action.Add(PostData(pkey), pkey)
                ElseIf pkey.Contains("message-" & uid) Or pkey.Contains("message_" & ActInfo.evRef.ToString) Then
                    action.Add(PostData(pkey), pkey)
                ElseIf pkey.Contains("element-" & uid) Or pkey.Contains("element_" & ActInfo.evRef.ToString) Then
                    action.Add(PostData(pkey), pkey)
                ElseIf pkey.Contains("url-" & uid) Or pkey.Contains("url_" & ActInfo.evRef.ToString) Then
                    action.Add(PostData(pkey), pkey)
                Else
                    ' Keys belonging to other controls on the page are ignored.
                    Continue For
                End If
            Next

            ' Serialization runs before the duration check below and covers every type.
            If Not SerializeObject(action, aResult.DataOut) Then
                aResult.sResult = "HSTouch Server Error, Serialization failed. Signal Action not added."
                Return aResult
            End If

            Select Case stype

                Case ActionSubType.message

                    Dim ts As New TimeSpan
                    ' TimeSpan.TryParse accepts forms such as 0:0 (hours:minutes) or 0:5:00, which
                    ' parses to five minutes. Text such as 5m fails and returns the format
                    ' message.
                    If Not System.TimeSpan.TryParse(duration, ts) Then
                        aResult.sResult = "Duration is not in the correct format, format is 0:0."
                        Return aResult
                    End If

            End Select

        Catch ex As Exception
            aResult.sResult = "ERROR, Exception in Action UI of HSTouch Server: " & ex.Message
            Return aResult
        End Try

        aResult.sResult = ""
        Return aResult

    End Function

    ''' <summary>
    ''' Reports the plug-in to the host as an IO interface.
    ''' </summary>
    Public Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
        Return Enums.eCapabilities.CA_IO
    End Function

    Public Property Condition(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.Condition
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements HomeSeerAPI.IPlugInAPI.ConfigDevice
        Return ""
    End Function

    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements HomeSeerAPI.IPlugInAPI.ConfigDevicePost
        Return Enums.ConfigDevicePostReturn.CallbackOnce
    End Function

    Public Function GenPage(ByVal link As String) As String Implements HomeSeerAPI.IPlugInAPI.GenPage
        Return ""
    End Function

    Public Function GetPagePlugin(ByVal page As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements HomeSeerAPI.IPlugInAPI.GetPagePlugin
        ' Relies on ConfigPage, which exists only after a successful InitIO.
        Return ConfigPage.GetPagePlugin(page, user, userRights, queryString)

    End Function

    ''' <summary>
    ''' Runs the saved action when its event fires. Fields are read as in ActionFormatUI, the client
    ''' is normalized, and the chosen type maps to one HST_Server call. With no DataIn it returns
    ''' False; otherwise it returns True even if a call threw, because exceptions are only logged.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.HandleAction

        Dim uid As String = ActInfo.UID
        Dim client = ""
        Dim screen = ""
        Dim message = ""
        Dim element = ""
        Dim url = ""
        Dim duration = ""
        Dim stype As ActionSubType

        Try
            If ActInfo.DataIn IsNot Nothing Then
                DeSerializeObject(ActInfo.DataIn, action)
            Else
                Return False
            End If

            For Each k As String In action.Keys

                If k.Contains("HSType-" & uid) Or k.Contains("HSType_" & ActInfo.evRef.ToString) Then
                    stype = Convert.ToInt32(action(k))
                ElseIf k.Contains("client-" & uid) Or k.Contains("client_" & ActInfo.evRef.ToString) Then
                    client = action(k)
                ElseIf k.Contains("screen-" & uid) Or k.Contains("screen_" & ActInfo.evRef.ToString) Then
                    screen = action(k)
                ElseIf k.Contains("message-" & uid) Or k.Contains("message_" & ActInfo.evRef.ToString) Then
                    message = action(k)
                ElseIf k.Contains("element-" & uid) Or k.Contains("element_" & ActInfo.evRef.ToString) Then
                    element = action(k)
                ElseIf k.Contains("url-" & uid) Or k.Contains("url_" & ActInfo.evRef.ToString) Then
                    url = action(k)
                ElseIf k.Contains("duration-" & uid) Or k.Contains("duration_" & ActInfo.evRef.ToString) Then
                    duration = action(k)
                End If

            Next

            ' A specific client keeps only its first two colon-separated parts, so a:b:c becomes
            ' a:b. A value with no colon throws on p(1), which is caught and leaves the client as
            ' saved. All Clients is passed on as an empty string.
            If client <> "All Clients" Then
                Try
                    Dim p() As String = client.Split(":"c)
                    client = p(0) & ":" & p(1)
                Catch
                End Try

            Else
                client = ""
            End If

            Select Case stype
                Case ActionSubType.screen
                    HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Only, client, screen, "")
                Case ActionSubType.close_screen
                    HST_Server.ClientAction(HSTServer.Actions.Screen_Close, client, screen, "")
                Case ActionSubType.screen_top
                    HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Also, client, screen, "")
                Case ActionSubType.message
                    Dim ts As New TimeSpan
                    ' A failed parse leaves ts at zero, so an unreadable duration is sent as
                    ' 0.0:0:0.
                    System.TimeSpan.TryParse(duration, ts)

                    ' The duration is rebuilt as days.hours:minutes:seconds without zero padding;
                    ' for example, 1:30:05 is sent as 0.1:30:5.
                    HST_Server.Broadcast(message, ts.Days.ToString & "." & ts.Hours.ToString & ":" & ts.Minutes.ToString & ":" & ts.Seconds.ToString, client)
                Case ActionSubType.set_url
                    HST_Server.ClientAction(HSTServer.Actions.Control_Set_URL_Norm, client, element, url)
                Case ActionSubType.sim_press
                    HST_Server.ClientAction(HSTServer.Actions.Control_Activate, client, element, "")
                Case ActionSubType.sim_release
                    HST_Server.ClientAction(HSTServer.Actions.Control_DeActivate, client, element, "")
            End Select
        Catch ex As Exception
            hs.WriteLog("HSTouch Server", "Error executing action: " & ex.Message)
        End Try
        Return True
    End Function

    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.HasConditions
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements HomeSeerAPI.IPlugInAPI.HasTriggers
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HSCOMPort() As Boolean Implements HomeSeerAPI.IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Every event type goes into the server's queue with only parms; EventType is not passed
    ''' along, and failures are ignored.
    ''' </summary>
    Public Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal parms() As Object) Implements HomeSeerAPI.IPlugInAPI.HSEvent
        Try
            HST_Server.EventQueueAddEvent(parms)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Starts the plug-in once; a second call while enabled returns an empty string at once. It
    ''' creates a default INI if none exists, loads the debug settings, and starts the hardware side
    ''' through InitHW. Pages and callbacks are registered only when InitHW returns no error text.
    ''' gIOEnabled is set even when InitHW returns an error message, and that message is returned to
    ''' the host.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements HomeSeerAPI.IPlugInAPI.InitIO
        If gIOEnabled Then Return ""

        AlreadyDisplayedError = False

        If hs.GetOSType = HomeSeerAPI.eOSType.Linux Then
            Linux = True
        End If

        InterfaceVersion = hs.InterfaceVersion

        GetEXEPath()

        ' A missing INI is created with debug off and an empty weather key; a failed write is
        ' ignored.
        If Not System.IO.File.Exists(FixPath(gEXEPath & "\Config\hspi_HSTouch.ini")) Then
            Dim SBIni = "[Settings]" & vbCrLf & "Debug=" & "False" & vbCrLf
            SBIni = SBIni & "DebugToFile=" & "False" & vbCrLf & "weatherapikey=" & vbCrLf
            Try
                System.IO.File.WriteAllText(FixPath(gEXEPath & "\Config\hspi_HSTouch.ini"), SBIni)
            Catch ex As Exception

            End Try
        End If

        gDebug = Trim(hs.GetINISetting("Settings", "Debug", "False", "hspi_HSTouch.ini"))
        ' Val turns the stored text into a number, so False or any other non-numeric text gives 0
        ' and turns file logging off, while 1 turns it on.
        gDebugToFile = CInt(Val(Trim(hs.GetINISetting("Settings", "DebugToFile", "0", "hspi_HSTouch.ini")))) <> 0


        Dim s As String = InitHW(port)

        If s = "" Then
            InitCommon()
        End If

        gIOEnabled = True

        Return s

    End Function

    ''' <summary>
    ''' Registers the configuration page and its links, then subscribes to five host event types.
    ''' Each subscription has its own Try, so one failed registration doesn't stop the rest, and all
    ''' subscribed events arrive through HSEvent. Finally it hands the host's device enumerator to
    ''' the server.
    ''' </summary>
    Private Sub InitCommon()
        ConfigPage = New ConfigWebPage("ConfigPage")
        hs.RegisterPage("HSTouchConfigPage", "HSTouch Server", "")
        Dim wpd As New HomeSeerAPI.WebPageDesc

        wpd.link = "HSTouchConfigPage"
        wpd.linktext = "HSTouch"
        wpd.page_title = "HSTouch Configuration"
        wpd.plugInName = "HSTouch Server"
        Try
            ' A failed config-link registration is ignored. RegisterLink below is not guarded, so
            ' its exception would propagate out of InitIO before gIOEnabled is set.
            callback.RegisterConfigLink(wpd)
        Catch
        End Try

        ' A fresh descriptor with the same values is registered as a normal menu link.
        wpd = New HomeSeerAPI.WebPageDesc
        wpd.link = "HSTouchConfigPage"
        wpd.linktext = "HSTouch"
        wpd.page_title = "HSTouch Configuration"
        wpd.plugInName = "HSTouch Server"
        callback.RegisterLink(wpd)

        Try
            callback.RegisterEventCB(Enums.HSEvent.STRING_CHANGE, "HSTouch Server", "")
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Failed registration of STRING CHANGE callback: " & ex.Message)
        End Try
        Try
            callback.RegisterEventCB(Enums.HSEvent.CONFIG_CHANGE, "HSTouch Server", "")
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Failed registration of CONFIG CHANGE callback: " & ex.Message)
        End Try
        Try
            callback.RegisterEventCB(Enums.HSEvent.CALLER_ID, "HSTouch Server", "")
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Failed registration of CALLER-ID callback: " & ex.Message)
        End Try
        Try
            callback.RegisterEventCB(Enums.HSEvent.VALUE_CHANGE, "HSTouch Server", "")
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Failed registration of VALUE CHANGE callback: " & ex.Message)
        End Try
        Try
            callback.RegisterEventCB(Enums.HSEvent.GENERIC, "HSTouch Server", "")
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Failed registration of GENERIC EVENT callback: " & ex.Message)
        End Try

        HST_Server.gDE = hs.GetDeviceEnumerator()

    End Sub

    Public Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
        Return ""
    End Function

    Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        ' Assigning through the function name fills in its return value, and the status reported
        ' is always OK.
        InterfaceStatus.intStatus = IPlugInAPI.enumInterfaceStatus.OK
    End Function

    Public ReadOnly Property Name() As String Implements HomeSeerAPI.IPlugInAPI.Name
        Get
            Return "HSTouch Server"
        End Get
    End Property

    ''' <summary>
    ''' These are passed to GetFormData, and the loop below reads lPairs entries of tPair.
    ''' </summary>
    Dim lPairs As Integer
    Dim tPair() As HomeSeerAPI.Pair
    ''' <summary>
    ''' Saves the settings form. Debug is cleared first and set again only by a detailed_logging
    ''' value of 1, so a post without that field turns debug off. The weather key is saved only when
    ''' it is posted.
    ''' </summary>
    Public Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
        GetFormData(data, lPairs, tPair)
        gDebug = False

        For p As Short = 0 To lPairs - 1
            Dim n As String = tPair(p).Name

            Select Case n
                Case "apikey"
                    hs.SaveINISetting("Settings", "weatherapikey", tPair(p).Value, "hspi_HSTouch.ini")
                Case "detailed_logging"
                    Dim v As String = tPair(p).Value
                    If v = "1" Then
                        gDebug = True
                    End If
            End Select
        Next

        hs.SaveINISetting("Settings", "Debug", gDebug.ToString, "hspi_HSTouch.ini")

        Return ""
    End Function

    ''' <summary>
    ''' Returns a default result; no device is polled.
    ''' </summary>
    Public Function PollDevice(ByVal dvref As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo Implements HomeSeerAPI.IPlugInAPI.PollDevice
        Dim Result As IPlugInAPI.PollResultInfo

        Return Result
    End Function

    Public Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements HomeSeerAPI.IPlugInAPI.PostBackProc
        Return ConfigPage.postBackProc(page, data, user, userRights)
    End Function

    Public Function RaisesGenericCallbacks() As Boolean Implements HomeSeerAPI.IPlugInAPI.RaisesGenericCallbacks
        Return False
    End Function

    Public Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of CAPI.CAPIControl)) Implements HomeSeerAPI.IPlugInAPI.SetIOMulti

    End Sub

    ''' <summary>
    ''' Sets both the class and the module shutdown flags before stopping the server, then clears
    ''' gIOEnabled so a later InitIO runs in full.
    ''' </summary>
    Public Sub ShutdownIO() Implements HomeSeerAPI.IPlugInAPI.ShutdownIO
        bShutDown = True
        gShutDown = True
        Try
            If HST_Server IsNot Nothing Then HST_Server.Shutdown()
        Catch
        End Try
        gIOEnabled = False
    End Sub

    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements HomeSeerAPI.IPlugInAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.SubTriggerName
        Get
            Return ""
        End Get
    End Property

    Public Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
        Return False
    End Function

    Public Function SupportsConfigDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDevice
        Return False
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function SupportsMultipleInstances() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerBuildUI
        Return ""
    End Function

    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerConfigured
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property TriggerCount() As Integer Implements HomeSeerAPI.IPlugInAPI.TriggerCount
        Get
            ' Return the number of custom triggers 
            ' in this plug-In.  
            Return 0
        End Get
    End Property

    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerFormatUI
        Return ""
    End Function

    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.TriggerName
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Returns the default structure, since TriggerCount reports no triggers.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIN As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.TriggerProcessPostUI

    End Function

    Public Function TriggerTrue(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerTrue
        Return True
    End Function

    Public Function ActionReferencesDevice(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionReferencesDevice
        Return False
    End Function

    Public Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As HomeSeerAPI.SearchReturn() Implements IPlugInAPI.Search
        Return Nothing
    End Function

    Public Function TriggerReferencesDevice(ByVal TrigInfo As IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Public Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IPlugInAPI.SpeakIn

    End Sub
End Class
