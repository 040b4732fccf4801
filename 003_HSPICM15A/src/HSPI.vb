Imports HomeSeerAPI

Public Class HSPI
    Implements IPlugInAPI

    ''' <summary>
    ''' Dispatches a call by name to a public method of this class through reflection, so HomeSeer
    ''' or another plugin can reach members that IPlugInAPI does not declare. An unknown name is
    ''' logged at Debug level and gives Nothing.
    ''' </summary>
    Public Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object Implements IPlugInAPI.PluginFunction
        Try
            Dim mi As System.Reflection.MethodInfo
            Dim ty As Type = Me.GetType
            ' GetMethod(proc) finds only public members and throws AmbiguousMatchException for an
            ' overloaded name; that exception is caught below and also gives Nothing.
            mi = ty.GetMethod(proc)
            If mi Is Nothing Then
                Log("Method " & proc & " does not exist in this plugin.", LogLevel.Debug)
                Return Nothing
            End If
            ' parms must match the target's parameter count and types or Invoke throws; an
            ' exception raised inside the target arrives wrapped in TargetInvocationException, so
            ' only the wrapper's message is logged.
            Return mi.Invoke(Me, parms)
        Catch ex As Exception
            Log("Error in PluginProc: " & ex.Message, LogLevel.Debug)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a public property by name through reflection; parms is passed as the index arguments,
    ''' so a non-indexed property needs Nothing or an empty array.
    ''' </summary>
    Public Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object Implements IPlugInAPI.PluginPropertyGet
        Try
            Dim prop As System.Reflection.PropertyInfo
            Dim ty As Type = Me.GetType
            prop = ty.GetProperty(proc)
            If prop Is Nothing Then
                Log("Property " & proc & " does not exist in this plugin.", LogLevel.Debug)
                Return Nothing
            End If
            ' Any exception here, such as a wrong index count, is caught and logged at Debug
            ' level, and the caller then gets Nothing, the same as for a missing property.
            Return prop.GetValue(Me, parms)
        Catch ex As Exception
            Log("Error in PluginPropertyGet: " & ex.Message, LogLevel.Debug)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a public property by name through reflection; a missing property is logged at Debug
    ''' level and otherwise ignored.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements IPlugInAPI.PluginPropertySet
        Try
            Dim prop As System.Reflection.PropertyInfo
            Dim ty As Type = Me.GetType
            prop = ty.GetProperty(proc)
            If prop Is Nothing Then
                Log("Property " & proc & " does not exist in this plugin.", LogLevel.Debug)
                Exit Sub
            End If
            ' Passing Nothing as the index limits this to non-indexed properties; a read-only
            ' property or a value of the wrong type throws and is only logged.
            prop.SetValue(Me, value, Nothing)
        Catch ex As Exception
            Log("Error in PluginPropertySet: " & ex.Message, LogLevel.Debug)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed plugin name that HomeSeer shows; the same text prefixes every action, trigger and
    ''' sub-trigger name built below.
    ''' </summary>
    Public ReadOnly Property Name As String Implements IPlugInAPI.Name
        Get
            Return "CM15A"
        End Get
    End Property

    Dim WebPage As Object

    ''' <summary>
    ''' False tells HomeSeer not to ask for a COM port, so the port argument given to InitIO is not
    ''' used.
    ''' </summary>
    Public ReadOnly Property HSCOMPort As Boolean Implements IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reports the I/O capability only, so HomeSeer routes device control to SetIOMulti.
    ''' </summary>
    Public Function Capabilities() As Integer Implements IPlugInAPI.Capabilities
        Return CType(HomeSeerAPI.Enums.eCapabilities.CA_IO, Integer)
    End Function

    Public Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
        AccessLevel = 1
    End Function

    ''' <summary>
    ''' Returns the shared gInterfaceStatus value as it stands; nothing in this class writes to it.
    ''' </summary>
    Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements IPlugInAPI.InterfaceStatus
        Return gInterfaceStatus
    End Function

    Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
        Return ""
    End Function


    ''' <summary>
    ''' Creates the shared oComm sender and fills HSDevices, a map from each device reference (as
    ''' text) to its house code plus unit code, e.g. ref 42 with house B and unit 7 stored as "B7".
    ''' </summary>
    Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO

        Try
            Dim sHC As String
            ' oComm is created before the device scan, so SetIOMulti and HandleAction have a
            ' sender even when the scan below fails.
            oComm = New CommThread
            Dim oDevice As Scheduler.Classes.DeviceClass
            ' The enumerator comes from HomeSeer; a Nothing result is turned into an exception so
            ' that it is logged by the handler below rather than failing on first use.
            Dim colDevices As Scheduler.Classes.clsDeviceEnumeration = CType(hs.GetDeviceEnumerator(), Scheduler.Classes.clsDeviceEnumeration)
            If colDevices Is Nothing Then
                Throw New System.Exception("CM15A failed to get a device enumerator from HomeSeer.")
            End If
            ' Continue Do in a Do...Loop Until jumps to the Until test, so a skipped device still
            ' reaches the Finished check and cannot end the scan early.
            Do
                oDevice = colDevices.GetNext

                If oDevice Is Nothing Then
                    Continue Do
                End If

                ' Devices with no interface name are skipped before the Trim call below, which
                ' would throw on Nothing.
                If oDevice.Interface(Nothing) Is Nothing Then
                    Continue Do
                End If

                ' The name is trimmed before the comparison, so a stored interface name with stray
                ' spaces still matches IFACE_NAME.
                If oDevice.Interface(Nothing).Trim = IFACE_NAME Then
                    Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = oDevice.PlugExtraData_Get(hs)
                    Dim X15 As New Classes.X15_Device
                    ' The X15Device record in the device's extra data holds the house code, unit
                    ' code, type and last value; devices of this plugin that do not have one yet
                    ' are left out of HSDevices.
                    X15 = CType(PEDGet(PED, "X15Device"), Classes.X15_Device)
                    If X15 IsNot Nothing Then
                        sHC = X15.Housecode & X15.DeviceCode
                        HSDevices.Item(oDevice.Ref(Nothing).ToString) = sHC
                    End If
                End If
            Loop Until colDevices.Finished
        Catch ex As Exception
            hs.WriteLog(IFACE_NAME & " Error", "Exception in Find_Create_Devices/Enumerator: " & ex.Message)
        End Try

        ' Gives back an empty string whether or not the scan succeeded; a failure only appears in
        ' the HomeSeer log.
        Return ""
    End Function

    Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks
        Return True
    End Function

    ''' <summary>
    ''' Turns each control request from HomeSeer into an X10 command, then stores the requested
    ''' value both on the HomeSeer device and in its X15Device record.
    ''' </summary>
    Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti
        Dim CC As CAPI.CAPIControl
        Dim HouseCode As String
        Dim dev As String
        Dim oSend As Scheduler.Classes.DeviceClass = Nothing

        ' Fallback address A1, used when a device has no X15Device record; the values carry over
        ' from the previous device in the loop once a record has been read.
        HouseCode = "A"
        dev = "1"
        Dim CurVal As Double
        Dim ReqVal As Double
        For Each CC In colSend
            oSend = hs.GetDeviceByRef(CC.Ref)
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = oSend.PlugExtraData_Get(hs)
            Dim X15 As New Classes.X15_Device
            X15 = CType(PEDGet(PED, "X15Device"), Classes.X15_Device)
            If X15 IsNot Nothing Then
                HouseCode = X15.Housecode
                dev = X15.DeviceCode
            End If

            ' Buttons send ControlValue itself as the command number; every other control type,
            ' such as a slider, is handled as a relative Bright or Dim step.
            Select Case CC.ControlType
                Case HomeSeerAPI.Enums.CAPIControlType.Button
                    ' The last three arguments stay zero here, and in HandleAction only the first
                    ' of them carries a value.
                    oComm.SendCommand(HouseCode, dev, CType(CC.ControlValue, Integer), 0, 0, 0)
                    hs.SetDeviceValueByRef(CC.Ref, CC.ControlValue, False)
                    If X15 IsNot Nothing Then
                        X15.Value = CC.ControlValue
                    End If
                    ' The changed record is written back to the extra data and then to the device,
                    ' so the next request can find the value it last set.
                    PEDAdd(PED, "X15Device", X15)
                    oSend.PlugExtraData_Set(hs) = PED

                ' The step is the gap between the stored value and the requested one, e.g. stored
                ' 30 and requested 70 sends Bright 40, stored 70 and requested 30 sends Dim 40,
                ' and equal values send Dim 0.
                Case Else
                    CurVal = X15.Value
                    ReqVal = CC.ControlValue
                    ' The difference is converted with CType, which rounds to the nearest whole
                    ' number before it is passed as the step count.
                    If CurVal < ReqVal Then
                        Console.WriteLine("bright " & (ReqVal - CurVal))
                        oComm.SendCommand(HouseCode, dev, Classes.X10Commands.Bright, CType(ReqVal - CurVal, Integer), 0, 0)
                    Else
                        Console.WriteLine("dim " & CurVal - ReqVal)
                        oComm.SendCommand(HouseCode, dev, Classes.X10Commands.Dim, CType(CurVal - ReqVal, Integer), 0, 0)
                    End If
                    X15.Value = CC.ControlValue
                    hs.SetDeviceValueByRef(CC.Ref, CC.ControlValue, False)
                    PEDAdd(PED, "X15Device", X15)

                    oSend.PlugExtraData_Set(hs) = PED

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Saves HomeSeer's events and devices, then sets the shared bShutDown flag.
    ''' </summary>
    Sub ShutdownIO() Implements IPlugInAPI.ShutDownIO

        Try
            ' The save is wrapped in its own Try so that a failed save is logged and bShutDown is
            ' still set afterwards.
            Try
                hs.SaveEventsDevices()
            Catch ex As Exception
                Log("could not save devices", LogLevel.Normal)
            End Try
            bShutDown = True
        Catch ex As Exception
            Log("Error ending " & IFACE_NAME & " Plug-In", LogLevel.Normal)
        End Try

    End Sub

    ''' <summary>
    ''' Only writes the event type to the console; no event is acted on.
    ''' </summary>
    Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal parms() As Object) Implements IPlugInAPI.HSEvent
        Console.WriteLine("HSEvent: " & EventType.ToString)
    End Sub

    Function PollDevice(ByVal dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice

    End Function

    Function GenPage(ByVal link As String) As String Implements IPlugInAPI.GenPage
        Return Nothing
    End Function

    Function PagePut(ByVal data As String) As String Implements IPlugInAPI.PagePut
        Return Nothing
    End Function

    Function GetPagePlugin(ByVal page As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
        Return Nothing
    End Function

    Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
        Return Nothing
    End Function

    Private mvarActionAdvanced As Boolean
    Property ActionAdvancedMode() As Boolean Implements IPlugInAPI.ActionAdvancedMode
        Set(ByVal value As Boolean)
            mvarActionAdvanced = value
        End Set
        Get
            ActionAdvancedMode = mvarActionAdvanced
        End Get
    End Property

    ''' <summary>
    ''' Builds the HTML for one Send Command action: drop lists for house code, unit code and
    ''' command, plus a value box for commands that take an amount.
    ''' </summary>
    Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI

        Dim UID As String = ActInfo.UID.ToString
        Dim stb As New System.Text.StringBuilder
        Dim HouseCode As String = ""
        Dim DeviceNumber As String = ""
        Dim Command As String = ""
        Dim v As String = ""
        Dim tb As Scheduler.clsJQuery.jqTextBox

        ' Control IDs join a prefix, the action UID and sUnique; the saved keys are later matched
        ' only by whether they contain the prefix plus UID, so the sUnique part does not affect
        ' lookups.
        Dim dl_Housecode As New Scheduler.clsJQuery.jqDropList("HouseCodes_" & UID & sUnique, Pagename, True)
        Dim dl_Device As New Scheduler.clsJQuery.jqDropList("DeviceCodes_" & UID & sUnique, Pagename, True)
        Dim dl_Command As New Scheduler.clsJQuery.jqDropList("Commands_" & UID & sUnique, Pagename, True)
        tb = New Scheduler.clsJQuery.jqTextBox("Value_" & UID & sUnique, "", "", Pagename, 5, True)
        ' The command list comes from the values of eCommandSend, so adding a member to that enum
        ' adds it to the list without other changes.
        Dim arrCommands As System.Array = System.Enum.GetValues(GetType(utils.eCommandSend))

        dl_Housecode.autoPostBack = True
        dl_Housecode.AddItem("--Please Select--", "", False)
        dl_Device.autoPostBack = True
        dl_Device.AddItem("--Please Select--", "", False)
        dl_Command.autoPostBack = True
        dl_Command.AddItem("--Please Select--", "", False)
        ' The shared action field is overwritten with this action's saved data, or reset to an
        ' empty collection for a new action, so another action's keys never feed into this page.
        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        Else
            action = New Classes.action
        End If

        ' Picks the saved selections back out of the collection so that each drop list can
        ' preselect them; keys with none of the four prefixes are ignored.
        For Each k As String In action.Keys
            Select Case True
                Case InStr(k, "HouseCodes_" & UID) > 0
                    HouseCode = action.Item(k)
                Case InStr(k, "DeviceCodes_" & UID) > 0
                    DeviceNumber = action.Item(k)
                Case InStr(k, "Commands_" & UID) > 0
                    Command = action.Item(k)
                Case InStr(k, "Value_" & UID) > 0
                    v = action.Item(k)
            End Select
        Next

        ' X10 uses sixteen house codes, A to P, each offered as both label and value.
        Const VALID_HC As String = "ABCDEFGHIJKLMNOP"

        For Each h As Char In VALID_HC
            dl_Housecode.AddItem(CType(h, String), CType(h, String), (CType(h, String) = HouseCode))
        Next
        stb.Append("Select House Code:")
        stb.Append(dl_Housecode.Build)

        ' "All" is offered ahead of units 1 to 16; HandleAction passes it unchanged to SendCommand
        ' as the unit.
        dl_Device.AddItem("All", "All", ("All" = DeviceNumber))
        For i As Integer = 1 To 16
            dl_Device.AddItem(i.ToString, i.ToString, (i.ToString = DeviceNumber))
        Next
        stb.Append("Select Unit Code:")
        stb.Append(dl_Device.Build)


        ' Each entry shows Description(command) and stores ToText(command), so the saved value is
        ' the ToText form and the preselect compares against that form.
        For Each SelectableCommand As utils.eCommandSend In arrCommands
            dl_Command.AddItem(Description(SelectableCommand), ToText(SelectableCommand), (ToText(SelectableCommand) = Command))
        Next
        stb.Append("Select Command:")
        stb.Append(dl_Command.Build)

        ' The value box is added only for Dim, Bright and Absolute; for any other command nothing
        ' for a value is shown.
        Select Case Command
            Case utils.eCommandSend.dïm, utils.eCommandSend.bright, utils.eCommandSend.absolute
                tb.defaultText = v
                stb.Append("Value:")
                stb.Append(tb.Build)
        End Select

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Counts the action's non-empty saved fields and reports it configured when that count equals
    ''' the fields needed: three, plus one more when the command takes a value.
    ''' </summary>
    Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Dim result As Boolean = False
        Dim iNumConfigured As Integer = 0
        ' House code, unit code and command are always required; the first loop below may raise
        ' this to four.
        Dim iNumControls As Integer = 3
        Dim UID As String = ActInfo.UID.ToString
        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
            ' Only a non-empty Commands entry for this UID can raise the count, e.g. Bright needs
            ' a value, so four fields must be filled; On needs three.
            For Each k As String In action.Keys
                If ((InStr(k, "Commands_" & UID) > 0) AndAlso (action.Item(k) <> "")) = False Then Continue For
                Select Case CType(action.Item(k), utils.eCommandSend)
                    Case eCommandSend.absolute, eCommandSend.bright, eCommandSend.dïm
                        iNumControls += 1
                End Select
            Next
            ' The Select Case ends at its first matching branch, so each key adds at most one to
            ' the count.
            For Each k As String In action.Keys
                Select Case True
                    Case (InStr(k, "HouseCodes_" & UID) > 0) AndAlso (action.Item(k) <> "")
                        iNumConfigured += 1
                    Case (InStr(k, "DeviceCodes_" & UID) > 0) AndAlso (action.Item(k) <> "")
                        iNumConfigured += 1
                    Case (InStr(k, "Commands_" & UID) > 0) AndAlso (action.Item(k) <> "")
                        iNumConfigured += 1
                    Case (InStr(k, "Value_" & UID) > 0) AndAlso (action.Item(k) <> "")
                        iNumConfigured += 1
                End Select
            Next
            ' The counts must be equal, e.g. house A, unit 3, command On with no value gives 3 of
            ' 3 and is configured, while Bright with an empty value gives 3 of 4 and is not.
            If iNumConfigured = iNumControls Then result = True
        End If
        Return result

    End Function

    Function ActionReferencesDevice(ByVal ActInfo As IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
        Return False
    End Function

    ''' <summary>
    ''' Builds the one-sentence summary HomeSeer shows for a configured action, from the house code,
    ''' unit, command description and optional value.
    ''' </summary>
    Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI

        Dim TheCommand As utils.eCommandSend
        Dim HouseCode As String
        Dim DeviceNumber As String
        Dim value As String = ""

        Dim stb As New System.Text.StringBuilder
        HouseCode = ""
        DeviceNumber = ""
        Dim UID As String = ActInfo.UID.ToString
        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If
        ' When DataIn is Nothing the loop reads whatever the shared action field held from the
        ' last call, and TheCommand stays at the enum's zero value.
        For Each k As String In action.Keys
            Select Case True
                Case InStr(k, "HouseCodes_" & UID) > 0
                    HouseCode = action.Item(k)
                Case InStr(k, "DeviceCodes_" & UID) > 0
                    DeviceNumber = action.Item(k)
                Case InStr(k, "Commands_" & UID) > 0
                    TheCommand = CType(action.Item(k), utils.eCommandSend)
                Case InStr(k, "Value_" & UID) > 0
                    value = action.Item(k)
            End Select
        Next

        ' Description turns the command back into the same readable text the drop list shows.
        stb.Append(" the system will execute the " & Description(TheCommand) & " command ")
        stb.Append("on Housecode " & HouseCode & " ")
        ' "All" is worded as all unit codes; any other value, even an empty one, is shown as a
        ' single unit.
        If DeviceNumber = "All" Then
            stb.Append("for all Unitcodes")
        Else
            stb.Append("for Unitcode " & DeviceNumber)
        End If

        ' The value is mentioned only when one was saved, so commands without an amount read
        ' without it.
        If value <> "" Then stb.Append(" with a value of " & value)

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Names are reported for numbers from 1 up to the number of actions, with the offset of one
    ''' applied before indexing; anything outside that range gives an empty string.
    ''' </summary>
    ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get

            SetActions()
            ' SetActions runs first so that actions is filled even if HomeSeer asks for a name
            ' before it asks for the count.
            If ActionNumber > 0 AndAlso ActionNumber <= actions.Count Then
                Return "CM15A: " & actions(ActionNumber - 1)
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Stores what the user posted for one action: this UID's old keys are removed, the posted
    ''' fields for this UID are added, and the collection is serialised into DataOut.
    ''' </summary>
    Function ActionProcessPostUI(ByVal PostData As Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI

        Dim ret As New IPlugInAPI.strMultiReturn
        Dim UID As String = ActInfo.UID.ToString
        ret.sResult = ""
        ' DataOut starts as the incoming data, so the early returns for empty posts leave the
        ' saved action as it was.
        ret.DataOut = ActInfo.DataIn
        ret.TrigActInfo = ActInfo

        ' A post with no fields is not an error; sResult stays empty and nothing changes.
        If PostData Is Nothing Then Return ret
        If PostData.Count < 1 Then Return ret
        Dim ret2 As Boolean
        Dim s As String
        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If

        Dim ts As Specialized.NameValueCollection
        ts = PostData
        Dim arr As Array
        arr = System.Enum.GetValues(GetType(utils.eCommandSend))

        ' Removes one matching key per pass and restarts the enumeration, since removing from a
        ' collection while enumerating it would break the loop; the passes stop when a full sweep
        ' finds no key with "_" plus this UID.
        Do
            ret2 = False
            For Each s In action.Keys
                If s.Contains("_" & UID) Then
                    action.Remove(s)
                    ret2 = True
                    Exit For
                End If
            Next
        Loop Until ret2 = False

        Try
            ' Posted names that are Nothing or blank are skipped before InStr, and only the four
            ' field prefixes with this UID are kept, so other form fields never enter the saved
            ' data.
            For Each s In ts.Keys
                If s Is Nothing Then Continue For
                If String.IsNullOrEmpty(s.Trim) Then Continue For

                Select Case True
                    Case InStr(s, "HouseCodes_" & UID) > 0, InStr(s, "DeviceCodes_" & UID) > 0, InStr(s, "Commands_" & UID) > 0, InStr(s, "Value_" & UID) > 0
                        ' Each posted value is stored under its field name, which is how the
                        ' readers above find it again by prefix.
                        action.Add(ts(s), s)
                End Select
            Next

            ' When serialisation fails DataOut may not hold the new data, so the error text in
            ' sResult is what HomeSeer reports.
            If SerializeObject(action, ret.DataOut) = False Then
                ret.sResult = IFACE_NAME & " Error, Serialization failed. Signal Action not added."
                Return ret
            End If

        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Action UI of " & IFACE_NAME & ": " & ex.Message
            Return ret
        End Try

        ret.sResult = ""
        Return ret
    End Function

    ''' <summary>
    ''' The list always has one entry after SetActions, so the count returned is 1.
    ''' </summary>
    Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        SetActions()
        Return actions.Count
    End Function

    Property Condition(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Runs a saved action by sending its command through oComm; without saved data it returns
    ''' False without sending.
    ''' </summary>
    Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
        Dim HouseCode As String = ""
        Dim Device As String = ""
        Dim Cmd As String = ""
        Dim value As String = ""


        Dim UID As String = ActInfo.UID.ToString
        Try
            ' Data is read into the shared action field, the same one the UI methods use.
            If ActInfo.DataIn IsNot Nothing Then
                DeSerializeObject(ActInfo.DataIn, action)
            Else
                Return False
            End If

            For Each k As String In action.Keys
                Select Case True
                    Case InStr(k, "HouseCodes_" & UID) > 0
                        HouseCode = action.Item(k)
                    Case InStr(k, "DeviceCodes_" & UID) > 0
                        Device = action.Item(k)
                    Case InStr(k, "Commands_" & UID) > 0
                        Cmd = action.Item(k)
                    Case InStr(k, "Value_" & UID) > 0
                        value = action.Item(k)
                End Select
            Next
            ' Cmd holds the ToText form saved by the drop list and must convert with CInt; Val
            ' reads a leading number and gives 0 for empty text, e.g. "" sends 0 and "12x" sends
            ' 12.
            oComm.SendCommand(HouseCode, Device, CInt(Cmd), CInt(Val(value)), 0, 0)

        Catch ex As Exception
            hs.WriteLog("CM15A", "Error executing action: " & ex.Message)
        End Try

        ' Any exception during the send is logged under CM15A, and True is still returned.
        Return True
    End Function

    ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            Return False
        End Get
    End Property

    Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        Return True
    End Function

    ''' <summary>
    ''' SetTriggers always leaves one entry, so this gives True.
    ''' </summary>
    ReadOnly Property HasTriggers As Boolean Implements IPlugInAPI.HasTriggers
        Get
            SetTriggers()
            ' IIf returns Object, which is converted back to Boolean for the property.
            Return IIf(triggers.Count > 0, True, False)
        End Get
    End Property

    ''' <summary>
    ''' Returns how many sub-triggers a trigger number has, 0 for a number outside the list.
    ''' </summary>
    ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            If ValidTrig(TriggerNumber) = False Then
                Return 0
            End If
            Dim trig As Classes.trigger
            trig = triggers.Item(TriggerNumber)
            ' SetTriggers stores Nothing as its only entry, so a lookup that returns that entry
            ' ends here with 0.
            If trig IsNot Nothing Then
                Return trig.Count
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Builds a sub-trigger name when both numbers are in range; ValidSubTrig checks the
    ''' sub-trigger number against the looked-up trigger's own count.
    ''' </summary>
    ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            If ValidSubTrig(TriggerNumber, SubTriggerNumber) Then
                Dim t As Classes.trigger
                t = triggers.Item(TriggerNumber)
                Return "CM15A: " & t(SubTriggerNumber - 1)
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Builds the trigger setup page the same way ActionBuildUI does, but with eCommandReceive
    ''' commands and without a value box.
    ''' </summary>
    Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI

        Dim UID As String = TrigInfo.UID.ToString
        Dim stb As New System.Text.StringBuilder
        Dim HouseCode As String = ""
        Dim DeviceNumber As String = ""
        Dim Command As String = ""
        Dim dl_Housecode As New Scheduler.clsJQuery.jqDropList("HouseCodes_" & UID & sUnique, Pagename, True)
        Dim dl_Device As New Scheduler.clsJQuery.jqDropList("DeviceCodes_" & UID & sUnique, Pagename, True)
        Dim dl_Command As New Scheduler.clsJQuery.jqDropList("Commands_" & UID & sUnique, Pagename, True)
        ' The values of eCommandReceive give the commands listed for a trigger, a different set
        ' from the sendable commands.
        Dim arrCommands As System.Array = System.Enum.GetValues(GetType(utils.eCommandReceive))

        dl_Housecode.autoPostBack = True
        dl_Housecode.AddItem("--Please Select--", "", False)
        dl_Device.autoPostBack = True
        dl_Device.AddItem("--Please Select--", "", False)
        dl_Command.autoPostBack = True
        dl_Command.AddItem("--Please Select--", "", False)
        ' The shared trigger field is replaced with this trigger's saved data or reset for a new
        ' trigger, as with the action field above.
        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        Else
            trigger = New Classes.trigger
        End If

        ' Only the house code, unit and command keys are read; triggers have no value field.
        For Each k As String In trigger.Keys
            Select Case True
                Case InStr(k, "HouseCodes_" & UID) > 0
                    HouseCode = trigger.Item(k)
                Case InStr(k, "DeviceCodes_" & UID) > 0
                    DeviceNumber = trigger.Item(k)
                Case InStr(k, "Commands_" & UID) > 0
                    Command = trigger.Item(k)
            End Select
        Next

        Const VALID_HC As String = "ABCDEFGHIJKLMNOP"

        For Each h As Char In VALID_HC
            dl_Housecode.AddItem(CType(h, String), CType(h, String), (CType(h, String) = HouseCode))
        Next
        stb.Append("Select House Code:")
        stb.Append(dl_Housecode.Build)

        dl_Device.AddItem("All", "All", ("All" = DeviceNumber))
        For i As Integer = 1 To 16
            dl_Device.AddItem(i.ToString, i.ToString, (i.ToString = DeviceNumber))
        Next
        stb.Append("Select Unit Code:")
        stb.Append(dl_Device.Build)


        For Each SelectableCommand As utils.eCommandReceive In arrCommands
            dl_Command.AddItem(Description(SelectableCommand), ToText(SelectableCommand), (ToText(SelectableCommand) = Command))
        Next
        stb.Append("Select Command:")
        stb.Append(dl_Command.Build)

        ' The three drop lists are returned as one HTML fragment, in order house code, unit code,
        ' command.
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Configured means all three trigger fields, house code, unit code and command, are present
    ''' and not empty for this UID.
    ''' </summary>
    ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
        Get
            Dim result As Boolean = False
            Dim iNumConfigured As Integer = 0
            ' Triggers need exactly three fields, since no command adds a value field.
            Dim iNumControls As Integer = 3
            Dim UID As String = TrigInfo.UID.ToString
            If TrigInfo.DataIn IsNot Nothing Then
                DeSerializeObject(TrigInfo.DataIn, trigger)
                For Each k As String In trigger.Keys
                    Select Case True
                        Case (InStr(k, "HouseCodes_" & UID) > 0) AndAlso (trigger.Item(k) <> "")
                            iNumConfigured += 1
                        Case (InStr(k, "DeviceCodes_" & UID) > 0) AndAlso (trigger.Item(k) <> "")
                            iNumConfigured += 1
                        Case (InStr(k, "Commands_" & UID) > 0) AndAlso (trigger.Item(k) <> "")
                            iNumConfigured += 1
                    End Select
                Next
                If iNumConfigured = iNumControls Then result = True
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Always False, so HomeSeer never links this plugin's triggers to a device.
    ''' </summary>
    Function TriggerReferencesDevice(ByVal TrigInfo As IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function

    ''' <summary>
    ''' Builds the readable summary for a saved trigger from the shared trigger field.
    ''' </summary>
    Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Dim TheCommand As utils.eCommandReceive
        Dim HouseCode As String
        Dim DeviceNumber As String

        Dim stb As New System.Text.StringBuilder
        HouseCode = ""
        DeviceNumber = ""

        Dim UID As String = TrigInfo.UID.ToString
        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        For Each k As String In trigger.Keys
            Select Case True
                Case InStr(k, "HouseCodes_" & UID) > 0
                    HouseCode = trigger.Item(k)
                Case InStr(k, "DeviceCodes_" & UID) > 0
                    DeviceNumber = trigger.Item(k)
                Case InStr(k, "Commands_" & UID) > 0
                    TheCommand = CType(trigger.Item(k), utils.eCommandReceive)
            End Select
        Next

        ' With no saved command TheCommand keeps the enum's zero value, and that value's
        ' description is shown.
        stb.Append(" the system detected the " & Description(TheCommand) & " command ")
        stb.Append("on Housecode " & HouseCode & " ")
        ' "All" is worded as any unit code, meaning the trigger is not tied to one unit.
        If DeviceNumber = "All" Then
            stb.Append("from a Unitcode")
        Else
            stb.Append("from Unitcode " & DeviceNumber)
        End If

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Checks the number with ValidTrig, which also fills the list, then applies the offset of one
    ''' to look up the name.
    ''' </summary>
    ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            If ValidTrig(TriggerNumber) = False Then
                Return ""
            End If
            Return "CM15A: " & triggers(TriggerNumber - 1)
        End Get
    End Property

    ''' <summary>
    ''' Stores posted trigger fields into the shared trigger field and serialises it into DataOut;
    ''' unlike the action version, earlier keys for this UID are not removed first.
    ''' </summary>
    Function TriggerProcessPostUI(ByVal PostData As Specialized.NameValueCollection, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        Dim ret As New IPlugInAPI.strMultiReturn
        Dim UID As String = TrigInfo.UID.ToString
        ret.sResult = ""
        ' DataOut starts as the incoming data, so an empty post leaves the saved trigger as it
        ' was.
        ret.DataOut = TrigInfo.DataIn
        ret.TrigActInfo = TrigInfo

        If PostData Is Nothing Then Return ret
        If PostData.Count < 1 Then Return ret
        Dim s As String

        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        Dim ts As Specialized.NameValueCollection
        ts = PostData

        ' Only HouseCodes, DeviceCodes and Commands fields for this UID are kept, and blank field
        ' names are skipped.
        Try
            For Each s In ts.Keys
                If s Is Nothing Then Continue For
                If String.IsNullOrEmpty(s.Trim) Then Continue For

                Select Case True
                    Case InStr(s, "HouseCodes_" & UID) > 0, InStr(s, "DeviceCodes_" & UID) > 0, InStr(s, "Commands_" & UID) > 0
                        ' The posted value is added under its field name; any exception from Add
                        ' or from serialisation is turned into the error text below.
                        trigger.Add(ts(s), s)
                End Select
            Next
            If SerializeObject(trigger, ret.DataOut) = False Then
                ret.sResult = IFACE_NAME & " Error, Serialization failed. Signal Trigger not added."
                Return ret
            End If

        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Trigger UI of " & IFACE_NAME & ": " & ex.Message
            Return ret
        End Try

        ret.sResult = ""
        Return ret
    End Function


    ''' <summary>
    ''' SetTriggers runs first, so the count is 1.
    ''' </summary>
    ReadOnly Property TriggerCount As Integer Implements IPlugInAPI.TriggerCount
        Get
            SetTriggers()
            Return triggers.Count
        End Get
    End Property

    ''' <summary>
    ''' True lets HomeSeer show the ConfigDevice page for this plugin's devices, and
    ''' SupportsAddDevice lets it be used for new ones too.
    ''' </summary>
    Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice
        Return True
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
        Return True
    End Function

    ''' <summary>
    ''' Builds the device settings form: house code, unit code and device type drop lists
    ''' preselected from the device's X15Device record, plus a Done button that posts back.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String _
        Implements IPlugInAPI.ConfigDevice

        Dim stb As New System.Text.StringBuilder
        Dim dl_DeviceCode As New Scheduler.clsJQuery.jqDropList("DeviceCode", "", False)
        Dim dl_HouseCode As New Scheduler.clsJQuery.jqDropList("HouseCode", "", False)
        Dim dl_DeviceType As New Scheduler.clsJQuery.jqDropList("DeviceType", "", False)
        Dim btn As New Scheduler.clsJQuery.jqButton("Save", "Done", "DeviceUtility", True)

        ' Defaults A and 1 are preselected when the device has no record yet or belongs to another
        ' interface.
        Dim DeviceNumber As String = "1"
        Dim HouseCode As String = "A"
        Dim DisplayMessage As String = ""
        Dim bCheck As Boolean
        Dim dtype As utils.eDeviceType
        Dim DeviceClass As Scheduler.Classes.DeviceClass = Nothing

        DeviceClass = hs.GetDeviceByRef(ref)

        ' The interface is compared without trimming here, unlike in InitIO.
        If DeviceClass.Interface(Nothing) = IFACE_NAME Then
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = DeviceClass.PlugExtraData_Get(hs)
            DisplayMessage = CType(PEDGet(PED, "DisplayMessage"), String)
            Dim X15 As Classes.X15_Device = CType(PEDGet(PED, "X15Device"), Classes.X15_Device)

            ' A device of this plugin without a record gets InitHSDevice here, but the record
            ' itself is created only when the form is posted to ConfigDevicePost.
            If X15 Is Nothing Then
                InitHSDevice(DeviceClass, 1)
            Else
                HouseCode = X15.Housecode
                DeviceNumber = X15.DeviceCode
                dtype = X15.DeviceType
            End If
        End If
        ' Units 1 to 16 are offered; the check matches the text form, e.g. DeviceNumber "7"
        ' preselects the seventh entry.
        For i As Integer = 1 To 16
            bCheck = IIf(i.ToString = DeviceNumber, True, False)
            dl_DeviceCode.AddItem(i.ToString, i.ToString, bCheck)
        Next

        For Each h As String In "ABCDEFGHIJKLMNOP"
            bCheck = IIf(h = HouseCode, True, False)
            dl_HouseCode.AddItem(h, h, bCheck)
        Next

        ' The device type list is built from eDeviceType, showing each name and posting its
        ' integer value; dtype stays at the zero value when no record exists.
        Dim arrdt As System.Array = System.Enum.GetValues(GetType(utils.eDeviceType))
        For Each DevType As utils.eDeviceType In arrdt
            bCheck = IIf(DevType = dtype, True, False)
            dl_DeviceType.AddItem(DevType.ToString(), CType(DevType, Integer), bCheck)
        Next

        ' The form's field names DeviceCode, HouseCode and DeviceType are the keys that
        ' ConfigDevicePost reads back from the posted data.
        Try
            stb.Append("<form id='frmTestSignal' name='TestSignal' method='Post'>")
            stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='610'>")

            stb.Append("  <tr><td colspan='4' align='Center' style='font-size:10pt; height:30px;' nowrap>Select a Housecode and Unitcode that matches one of the devices HomeSeer will be communicating with.</td></tr>")
            stb.Append("  <tr>")
            stb.Append("   <td nowrap class='tablecolumn' align='center' width='70'>House<br>Code</td>")
            stb.Append("   <td nowrap class='tablecolumn' align='center' width='70'>Unit<br>Code</td>")
            stb.Append("   <td nowrap class='tablecolumn' align='center' width='30'>Device<br>Type</td>")
            stb.Append("   <td nowrap class='tablecolumn' align='center' width='200'>&nbsp;</td>")
            stb.Append("  </tr>")
            stb.Append("  <tr>")
            stb.Append("   <td class='tablerowodd' align='center'>" & dl_HouseCode.Build & "</td>")
            stb.Append("   <td class='tablerowodd' align='center'>" & dl_DeviceCode.Build & "</td>")
            stb.Append("   <td class='tablerowodd' align='center'>" & dl_DeviceType.Build & "</td>")
            stb.Append("   <td class='tablerowodd' align='left'>" & btn.Build & "</td>")
            stb.Append("  </tr>")
            stb.Append(" </table>")
            stb.Append("</form>")
            Return stb.ToString
        Catch ex As Exception
            ' Any exception while building the form returns the error text as the page content.
            Return Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Applies a posted device form: the device gets an X15Device record, a house and unit code, a
    ''' code string and the controls for its type, and devices and events are saved.
    ''' </summary>
    Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements HomeSeerAPI.IPlugInAPI.ConfigDevicePost

        Dim DeviceClass As Scheduler.Classes.DeviceClass = Nothing
        Dim HC As String
        Dim ret As Integer

        Dim parts As Collections.Specialized.NameValueCollection
        Dim X15 As New Classes.X15_Device
        Dim bIsNewDevice As Boolean

        ' DoneAndCancel is returned in every case, including when an exception is swallowed below.
        ret = Enums.ConfigDevicePostReturn.DoneAndCancel
        bIsNewDevice = False

        Try

            ' data arrives as a URL-encoded query string, so its fields are read by the same names
            ' the ConfigDevice form used.
            parts = System.Web.HttpUtility.ParseQueryString(data)

            DeviceClass = hs.GetDeviceByRef(ref)

            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = DeviceClass.PlugExtraData_Get(hs)
            X15 = CType(PEDGet(PED, "X15Device"), Classes.X15_Device)
            ' A device with no record is treated as new: it is initialised, its controls are
            ' cleared and On/Off buttons are added, then a fresh record is made.
            If X15 Is Nothing Then
                InitHSDevice(DeviceClass, 1)
                ClearControls(DeviceClass.Ref(Nothing), True)
                AddButtons(ref, eButtonType.OnOff)
                bIsNewDevice = True
                X15 = New Classes.X15_Device
            End If

            X15.DeviceCode = parts.Item("DeviceCode")
            X15.Housecode = parts.Item("HouseCode")
            ' The code string joins house and unit, e.g. house C and unit 12 give "C12", and goes
            ' both into HSDevices and onto the HomeSeer device.
            HC = X15.Housecode & X15.DeviceCode
            HSDevices.Item(ref.ToString) = HC

            DeviceClass.Code(hs) = HC

            ' Controls are rebuilt only when the posted type differs from the stored one or the
            ' device is new, so saving without a type change keeps the existing buttons.
            If ((X15.DeviceType = parts.Item("DeviceType")) = False) Or (bIsNewDevice = True) Then
                Select Case True
                    ' A Switch device loses dimming and DeviceVSP_ClearBoth is called for value 1;
                    ' any other type can dim and gets a slider, which SetIOMulti then handles as
                    ' Bright or Dim steps.
                    Case parts.Item("DeviceType") = eDeviceType.Switch
                        DeviceClass.Can_Dim(hs) = False
                        hs.DeviceVSP_ClearBoth(ref, 1)
                    Case Else
                        DeviceClass.Can_Dim(hs) = True
                        AddButtons(ref, eButtonType.Slider)
                End Select
                X15.DeviceType = CType(parts.Item("DeviceType"), eDeviceType)
            End If

            ' The extra data is read again from the device after the control changes above, then
            ' the record is stored into it and written back.
            PED = DeviceClass.PlugExtraData_Get(hs)
            PEDAdd(PED, "X15Device", X15)
            DeviceClass.PlugExtraData_Set(hs) = PED

            hs.SaveEventsDevices()
            Return ret

        Catch ex As Exception
        End Try
        ' Reached only after an exception, which is discarded; the caller still gets
        ' DoneAndCancel.
        Return CType(ret, Enums.ConfigDevicePostReturn)
    End Function

    Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As SearchReturn() Implements IPlugInAPI.Search

    End Function

    Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String) Implements IPlugInAPI.SpeakIn
        'Text to speech is not supported by this plugin
    End Sub

    'Internal procedures
    Private triggers As New Classes.hsCollection
    ''' <summary>
    ''' Shared scratch copy of one trigger's saved fields, replaced by each trigger UI call, so its
    ''' contents are valid only for the call that loaded it.
    ''' </summary>
    Private trigger As New Classes.trigger
    ''' <summary>
    ''' List of action types; SetActions fills it with one entry the first time it is needed.
    ''' </summary>
    Private actions As New Classes.hsCollection
    ''' <summary>
    ''' Shared scratch copy of one action's saved fields, filled by deserialising DataIn in each
    ''' action method.
    ''' </summary>
    Private action As New Classes.action
    ''' <summary>
    ''' Page name passed to every jQuery control on the event pages, so their postbacks go to the
    ''' Events page.
    ''' </summary>
    Const Pagename As String = "Events"

    ''' <summary>
    ''' Fills the actions list on first use; the Count check keeps repeated calls from adding the
    ''' entry twice.
    ''' </summary>
    Sub SetActions()
        Dim o As Object = Nothing
        If actions.Count = 0 Then
            actions.Add(o, "Send Command")
        End If
    End Sub

    ''' <summary>
    ''' Fills the triggers list once with its single entry; later calls see a count of 1 and do
    ''' nothing.
    ''' </summary>
    Sub SetTriggers()
        Dim o As Object = Nothing
        If triggers.Count = 0 Then
            triggers.Add(o, "Recieve Command")
        End If
    End Sub

    ''' <summary>
    ''' Accepts trigger numbers from 1 up to the number of triggers, after making sure the list is
    ''' filled.
    ''' </summary>
    Friend Function ValidTrig(ByVal TrigIn As Integer) As Boolean
        SetTriggers()
        If (TrigIn > 0) AndAlso (TrigIn <= triggers.Count) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks both numbers; it does not call SetTriggers, so it returns False while the triggers
    ''' list is still empty, and also when the looked-up trigger is Nothing.
    ''' </summary>
    Function ValidSubTrig(ByVal TrigIn As Integer, ByVal SubTrigIn As Integer) As Boolean
        Dim t As Classes.trigger = Nothing
        If (TrigIn > 0) AndAlso (TrigIn <= triggers.Count) Then
            t = triggers.Item(TrigIn)
            If t IsNot Nothing Then
                If (SubTrigIn > 0) AndAlso (SubTrigIn <= t.Count) Then Return True
            End If
        End If
        Return False
    End Function
End Class
