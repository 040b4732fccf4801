' Talks to the lighting bridges through their JSON HTTP interface and keeps the lamp and sensor
' type tables in step with an optional import file. Group calls build Hue.Group or DeCONZ.Group
' bodies, chosen by the bridge row's flags, and send them straight through SendJsonCommand.
' SetLights and DimLights instead assemble a StateSet and pass it to SetState, which removes
' conflicting fields and enqueues it on the command queue kept for the bridge serial.
' SendJsonCommand serializes with Newtonsoft.Json, sends the bytes through SendRequest and
' classifies the reply with CheckJsonResult; GetJsonCommand does the same for GET and deserializes
' into the requested type. An unauthorized-user reply or an HTTP 403 sets BecameUnregistered in
' HueBridgeCaches or DeConzBridgeCaches, and SetLights reads that flag after light commands.
Imports System.IO
Imports Scheduler
Imports HomeSeerAPI
Imports System.Xml
Imports HSPI_LanvalinHue.HueTools


Friend Class BridgeApi

    Private Shared Philips As Boolean = False
    Private Shared DeCons As Boolean = False

    ''' <summary>
    ''' Imports lamp and sensor types from LanvalinHueImports.xml in the Config folder, once, because
    ''' the file is removed after a successful run. Without the file nothing happens.
    ''' </summary>
    Friend Shared Sub CheckNewImports()
        Dim importfile As String = hs.GetAppPath & "/Config/LanvalinHueImports.xml"
        Dim linerow As HueDataSet.LampTypesTableRow
        Dim sensorrow As HueDataSet.SensorTypesTableRow

        ' Collects the ModelIDs whose IconType changed, so that after the lamp loop only those
        ' devices have their images refreshed.
        Dim ImportedList As New List(Of String)

        If File.Exists(importfile) = True Then
            ' CDbl parses with the current culture, so the points used in the file are swapped for
            ' this culture's decimal separator first: with a comma culture, "1.5" becomes "1,5"
            ' and parses to 1.5 instead of being read with the point as a group separator.
            Dim separator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

            Log("Importing lamp and sensor Types", LogLevel.Normal)
            If TrSwitchAll.TraceVerbose Then Log("New definitions found for lamps and sensors, importing it", LogLevel.Normal)
            Try
                Dim myxml As XmlDocument = New XmlDocument()
                ' With no resolver, Load does not fetch external DTDs or entities that the file
                ' refers to.
                myxml.XmlResolver = Nothing
                myxml.Load(importfile)
                ' GetElementsByTagName searches the whole document, so LampType elements are found
                ' at any depth, not only directly under the root.
                Dim xNodes As XmlNodeList = myxml.GetElementsByTagName("LampType")

                For Each xn As XmlNode In xNodes
                    Dim insert As Boolean = False
                    ' xn("ModelID") is the first ModelID child; if it is missing, InnerText
                    ' throws, the catch below ends the import, and the file is not deleted, while
                    ' rows already edited by earlier nodes stay edited.
                    linerow = LampTypesTable.FindByModelID(xn("ModelID").InnerText)
                    ' An unknown model gets a detached new row; it joins the table only after all
                    ' of its fields have been filled for this node.
                    If linerow Is Nothing Then
                        linerow = LampTypesTable.NewLampTypesTableRow
                        insert = True
                        linerow.ModelID = xn("ModelID").InnerText
                    End If
                    ' Contains is a plain text search over the node's inner XML, so a field is
                    ' applied whenever its tag name appears anywhere inside the LampType node; a
                    ' field that does not appear keeps the row's current value.
                    If xn.InnerXml.Contains("ctEnabled") Then
                        ' Each value is written only when it differs, so an import that repeats
                        ' what is already stored leaves the row unmodified.
                        If linerow.ctEnabled <> CBool(xn("ctEnabled").InnerText) Then
                            linerow.ctEnabled = CBool(xn("ctEnabled").InnerText)
                        End If
                    End If
                    If xn.InnerXml.Contains("GamutType") Then
                        If linerow.GamutType <> xn("GamutType").InnerText Then
                            linerow.GamutType = xn("GamutType").InnerText
                        End If
                    Else
                        ' GamutType is the one lamp field that is reset when absent: a LampType
                        ' without it ends up with an empty GamutType instead of keeping the old
                        ' one.
                        linerow.GamutType = ""
                    End If

                    If xn.InnerXml.Contains("HueEnabled") Then
                        If linerow.HueEnabled <> CBool(xn("HueEnabled").InnerText) Then
                            linerow.HueEnabled = CBool(xn("HueEnabled").InnerText)
                        End If
                    End If
                    If xn.InnerXml.Contains("IconType") Then
                        If linerow.IconType <> xn("IconType").InnerText Then
                            linerow.IconType = xn("IconType").InnerText
                            ' Only an IconType change puts the model on the image refresh list;
                            ' changes to power, usage or capability flags do not.
                            ImportedList.Add(linerow.ModelID)
                        End If
                    End If
                    If xn.InnerXml.Contains("MaxPower") Then
                        If linerow.MaxPower <> CDbl(xn("MaxPower").InnerText.Replace(".", separator)) Then
                            linerow.MaxPower = CDbl(xn("MaxPower").InnerText.Replace(".", separator))
                        End If
                    End If
                    If xn.InnerXml.Contains("MaxUsage") Then
                        If linerow.MaxUsage <> CDbl(xn("MaxUsage").InnerText.Replace(".", separator)) Then
                            linerow.MaxUsage = CDbl(xn("MaxUsage").InnerText.Replace(".", separator))
                        End If
                    End If
                    If xn.InnerXml.Contains("OffNoTransition") Then
                        If linerow.OffNoTransition <> CBool(xn("OffNoTransition").InnerText) Then
                            linerow.OffNoTransition = CBool(xn("OffNoTransition").InnerText)
                        End If
                    End If
                    If xn.InnerXml.Contains("StandbyPower") Then
                        If linerow.StandbyPower <> CDbl(xn("StandbyPower").InnerText.Replace(".", separator)) Then
                            linerow.StandbyPower = CDbl(xn("StandbyPower").InnerText.Replace(".", separator))
                        End If
                    End If
                    If xn.InnerXml.Contains("xyEnabled") Then
                        If linerow.xyEnabled <> CBool(xn("xyEnabled").InnerText) Then
                            linerow.xyEnabled = CBool(xn("xyEnabled").InnerText)
                        End If
                    End If
                    If xn.InnerXml.Contains("BrightEnabled") Then
                        If linerow.BrightEnabled <> CBool(xn("BrightEnabled").InnerText) Then
                            linerow.BrightEnabled = CBool(xn("BrightEnabled").InnerText)
                        End If
                    End If
                    ' New models are added here, after their fields are set; rows for known models
                    ' were edited in place and need no add.
                    If insert Then LampTypesTable.AddLampTypesTableRow(linerow)

                Next xn
                ' Runs once after every LampType node has been applied, before any image refresh
                ' or sensor work.
                UpdateLampTypes()

                ' Icon updates starts here
                If ImportedList.Count > 0 Then DevicesUpdateImages(ImportedList)

                ' The same document is reused; sensor types are keyed by their Type text rather
                ' than by a model ID.
                xNodes = myxml.GetElementsByTagName("SensorType")

                For Each xn As XmlNode In xNodes
                    Dim insert As Boolean = False
                    ' A missing Type child throws here and stops the import in the same way as a
                    ' missing ModelID.
                    sensorrow = SensorTypesTable.FindByType(xn("Type").InnerText)
                    If sensorrow Is Nothing Then
                        sensorrow = SensorTypesTable.NewSensorTypesTableRow
                        insert = True
                        sensorrow.Type = xn("Type").InnerText
                    End If
                    ' commonname is read without a Contains check, so a SensorType without it
                    ' throws and aborts the import before the file is deleted.
                    sensorrow.commonname = xn("commonname").InnerText
                    ' Unlike the lamp loop, sensor flags are assigned without comparing to the
                    ' stored value first, so present flags are always written.
                    If xn.InnerXml.Contains("ButtoneventEnabled") Then
                        sensorrow.ButtoneventEnabled = CBool(xn("ButtoneventEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("PresenceEnabled") Then
                        sensorrow.PresenceEnabled = CBool(xn("PresenceEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("DaylightEnabled") Then
                        sensorrow.DaylightEnabled = CBool(xn("DaylightEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("FlagEnabled") Then
                        sensorrow.FlagEnabled = CBool(xn("FlagEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("HumidityEnabled") Then
                        sensorrow.HumidityEnabled = CBool(xn("HumidityEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("LightlevelEnabled") Then
                        sensorrow.LightlevelEnabled = CBool(xn("LightlevelEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("OpenEnabled") Then
                        sensorrow.OpenEnabled = CBool(xn("OpenEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("StatusEnabled") Then
                        sensorrow.StatusEnabled = CBool(xn("StatusEnabled").InnerText)
                    End If
                    If xn.InnerXml.Contains("TemperatureEnabled") Then
                        sensorrow.TemperatureEnabled = CBool(xn("TemperatureEnabled").InnerText)
                    End If
                    If insert Then SensorTypesTable.AddSensorTypesTableRow(sensorrow)
                Next xn
                UpdateSensorTypes()

                ' Delete runs only after both loops and both update calls finish without an
                ' exception, so a failed import leaves the file for a later call, while rows
                ' changed before the failure stay changed.
                File.Delete(importfile)
            Catch e As Exception
                ' The message goes to the normal log and the full exception detail only to the
                ' verbose log.
                Log("Error: " & e.Message, LogLevel.Normal)
                Log(GetExceptionInfo(e), LogLevel.Verbose)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Dumps the lamp and sensor type tables into the Logs folder as XML in files named .txt; the
    ''' False argument of DataTable.WriteXml writes each table by itself, without related child
    ''' tables.
    ''' </summary>
    Friend Shared Sub ExportTypesandModels()
        Dim path As String = hs.GetAppPath & "/Logs/"
        LampTypesTable.WriteXml(path & "LampTypes.txt", False)
        SensorTypesTable.WriteXml(path & "SensorTypes.txt", False)
        Log("Definitions for lamps and sensors exported", LogLevel.Normal)

    End Sub

#Region "Groups"

    ''' <summary>
    ''' Pushes a group's current name and light list to the bridge with a PUT to /groups/{ID}; the
    ''' bridge row's Philips flag picks Hue.Group or DeCONZ.Group as the body type, and both carry
    ''' the same two fields.
    ''' </summary>
    Friend Shared Sub GroupUpdate(GroupRow As HueDataSet.MyGroupsTableRow)
        'Used to update lightd in group
        Dim data As String

        If GroupRow.MyBridgesTableRow.Philips Then
            Dim url As String = GroupRow.MyBridgesTableRow.BaseURL & "/groups/" & GroupRow.ID
            Dim hueCommand As Hue.Group = New Hue.Group
            hueCommand.lights = GroupRow.Lights
            hueCommand.name = GroupRow.Name
            ' SendJsonCommand returns an integer result code, not the bridge's reply text, so data
            ' holds that code as a string when it is logged.
            data = SendJsonCommand(url, hueCommand, "PUT")
        Else
            Dim url As String = GroupRow.MyBridgesTableRow.BaseURL & "/groups/" & GroupRow.ID
            Dim Command As DeCONZ.Group = New DeCONZ.Group
            Command.lights = GroupRow.Lights
            Command.name = GroupRow.Name

            data = SendJsonCommand(url, Command, "PUT")
        End If
        Log("updating Group: " & GroupRow.Name & ":" & data, LogLevel.Debug)

    End Sub

    ''' <summary>
    ''' Creates a group with a POST to /groups and then recovers its bridge-assigned ID: it lists
    ''' all groups and fetches each one until a name equals the row's name. The first enumerated
    ''' group with a matching name supplies grouprow.ID, so names should be unique on the bridge.
    ''' </summary>
    Friend Shared Sub GroupAdd(BridgeSerial As String, ByRef grouprow As HueDataSet.MyGroupsTableRow)
        'Used to add a group, also updates name and lights
        Dim url As String = grouprow.MyBridgesTableRow.BaseURL & "/groups"

        Dim ModelType As String
        Dim Command As Hue.Group
        Dim Grouplist As Dictionary(Of String, Hue.Group)

        If grouprow.MyBridgesTableRow.Philips Then

            Command = New Hue.Group
            Grouplist = New Dictionary(Of String, Hue.Group)
            ModelType = "hueGroup"
            Command.name = grouprow.Name
            Command.lights = grouprow.Lights

            ' The listing runs only when the POST result code is Success; any other code only logs
            ' the URL and leaves grouprow.ID as it was.
            If SendJsonCommand(url, Command, "POST") = JSONErrorCode.Success Then
                Log("New group " & grouprow.Name & " successfully created on the bridge", LogLevel.Normal)
                Threading.Thread.Sleep(1000)
                ' With Dict True and "hueGroup", GetJsonCommand returns a Dictionary keyed by
                ' group ID; only its keys are used, and each group is fetched again on its own URL
                ' to read the name.
                Grouplist = GetJsonCommand(url, Grouplist, True, ModelType)

                For Each g In Grouplist.Keys
                    url = grouprow.MyBridgesTableRow.BaseURL & "/groups/" & g
                    Command = GetJsonCommand(url, New Hue.Group)
                    If Command.name = grouprow.Name Then
                        grouprow.ID = g
                        ' Only this branch calls AcceptChanges, so the new ID is recorded as an
                        ' unchanged value in the data set; the deCONZ branch leaves the row
                        ' modified.
                        grouprow.AcceptChanges()
                        Exit For
                    End If
                Next g
            Else
                Log("creating group " & Command.name & " with " & url, LogLevel._Error)
            End If
        Else
            Dim deCONZCommand As DeCONZ.Group = New DeCONZ.Group
            Dim deCONZGrouplist As Dictionary(Of String, DeCONZ.Group) = New Dictionary(Of String, DeCONZ.Group)
            ModelType = "deCONZGroup"
            deCONZCommand.name = grouprow.Name
            deCONZCommand.lights = grouprow.Lights
            If SendJsonCommand(url, deCONZCommand, "POST") = JSONErrorCode.Success Then
                Log("New group " & grouprow.Name & " successfully created on the bridge", LogLevel.Normal)
                Threading.Thread.Sleep(1000)
                deCONZGrouplist = GetJsonCommand(url, deCONZGrouplist, True, ModelType)

                ' After a match, url and deCONZCommand both refer to the matched group, so the PUT
                ' that follows the loop sends that group's fetched data back to its own URL.
                For Each g In deCONZGrouplist.Keys
                    url = grouprow.MyBridgesTableRow.BaseURL & "/groups/" & g
                    deCONZCommand = GetJsonCommand(url, New DeCONZ.Group)
                    If deCONZCommand.name = grouprow.Name Then
                        grouprow.ID = g
                        Exit For
                    End If
                Next g

                ' update the group
                SendJsonCommand(url, deCONZCommand, "PUT")


            Else
                Log("creating group " & deCONZCommand.name & " with " & url, LogLevel._Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends only a new name; SendJsonCommand leaves members that are Nothing out of the JSON, so
    ''' the PUT body carries just what is set here. The body type is chosen by
    ''' HueTools.BridgeSupplier returning "Philips", not by the row flag used in the other group
    ''' methods.
    ''' </summary>
    Friend Shared Sub GroupRename(IDKey As IDKey, NewName As String)

        Dim url As String = MyBridgesTable.FindByBridgeSerial(IDKey.BridgeSerial).BaseURL & "/groups/" & IDKey.ID
        Dim command As Hue.Group
        If HueTools.BridgeSupplier(IDKey.BridgeSerial) = "Philips" Then
            command = New Hue.Group With {.name = NewName}
            SendJsonCommand(url, command, "PUT")
        Else
            Dim deCONZCommand As DeCONZ.Group = New DeCONZ.Group With {.name = NewName}
            SendJsonCommand(url, deCONZCommand, "PUT")
        End If
    End Sub

    ''' <summary>
    ''' Deletes with a raw WebClient DELETE and an empty body rather than through SendJsonCommand,
    ''' so the reply is not passed through CheckJsonResult and no unregistration flag can be set;
    ''' the reply text is only logged when verbose tracing is on.
    ''' </summary>
    Friend Shared Sub GroupDelete(BridgeSerial As String, ID As String)
        Dim data As String = ""
        Dim url As String = MyBridgesTable.FindByBridgeSerial(BridgeSerial).BaseURL & "/groups/" & ID
        Try
            Using c As New Net.WebClient
                data = c.UploadString(url, "DELETE", "")
            End Using
            ' Reaching this line only means the HTTP call did not throw; an error object inside
            ' data is not inspected, and the name is looked up from MyGroupsTable.
            Log("Group " & MyGroupsTable.FindByBridgeSerialID(BridgeSerial, ID).Name & " succesfully deleted", LogLevel.Normal)
        Catch ex As Exception
            Log("Error while deleting group: " & GetExceptionInfo(ex), LogLevel.Normal)
        End Try


        If TrSwitchAll.TraceVerbose Then Log("deleted group " & data, LogLevel.Verbose)
    End Sub

#End Region

#Region "lights"


    ''' <summary>
    ''' Builds one StateSet for a light or group from the optional arguments and passes it to
    ''' SetState; arguments left Nothing stay unset. For lamp types with xyEnabled but not
    ''' HueEnabled, hue and saturation are converted to an xy pair, with missing parts taken from
    ''' the cached state. Unless Lon is given, the device is switched on when the cache shows it
    ''' off, subject to NotOnForHueSatCT.
    ''' </summary>
    Friend Shared Sub SetLights(Type As ApiSubTypes, IDKey As IDKey, Optional ByVal Lon As Nullable(Of Boolean) = Nothing, Optional ByVal Transition As Nullable(Of Int32) = Nothing, Optional ByVal Bri As Nullable(Of Int32) = Nothing, Optional ByVal Hue As Nullable(Of Int32) = Nothing, Optional ByVal Sat As Nullable(Of Int32) = Nothing, Optional ByVal ct As Nullable(Of Integer) = Nothing, Optional ByVal Alert As String = Nothing, Optional ByVal Effect As String = Nothing, Optional ByVal Speed As Nullable(Of Int32) = Nothing)

        Dim CommandStateSet As New StateSet
        Dim bridge As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(IDKey.BridgeSerial)
        Dim xy As List(Of Double) = Nothing

        If Type = ApiSubTypes.Light Then
            Dim bulb As HueDataSet.MyLightsTableRow = MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID)
            ' The effect and alert clean-up and the xy conversion below apply only to lights with
            ' a non-zero RefHue whose cached state is on.
            If bulb.RefHue <> 0 AndAlso bulb.state.on Then
                ' Errors while reading the cached effect or alert are swallowed, so the command is
                ' still built without that clean-up.
                Try
                    ' In VB a Nothing string compares equal to "", so a call without Effect sends
                    ' "none" whenever the light still reports an effect, which ends it.
                    If Effect = "" Then
                        If bulb.state.effect <> "none" Then Effect = "none"
                    Else
                        ' When an effect is given on a deCONZ bridge, colorloopspeed goes with it,
                        ' taken from Speed or else StandardColorLoopSpeed.
                        If bulb.MyBridgesTableRow.deCONZ Then CommandStateSet.colorloopspeed = If(Speed, StandardColorLoopSpeed)
                    End If
                    ' Alert is treated like Effect: when none is given and the light still reports
                    ' one, "none" is sent.
                    If Alert = "" Then
                        If bulb.state.alert <> "none" Then Alert = "none"
                    End If
                Catch ex As Exception

                End Try

                ' Only lamp types that accept xy but not hue/sat are converted; other lamps get
                ' hue and sat as passed.
                If Not bulb.LampTypesTableRow.HueEnabled And bulb.LampTypesTableRow.xyEnabled Then
                    If Hue IsNot Nothing OrElse Sat IsNot Nothing Then
                        ' If hue or sat is not provided use existing values

                        If Hue Is Nothing Then Hue = bulb.state.hue
                        If Sat Is Nothing Then Sat = bulb.state.sat
                        If Bri Is Nothing Then Bri = bulb.state.bri
                        ' convert hue and sat to xy
                        Dim C As New ConvertColor(Hue, Sat, Bri, True, "C")
                        xy = C.xy
                        ' Hue, Sat and Bri are cleared so only xy is sent; a Bri passed by the
                        ' caller is therefore used in the conversion and not sent as a separate
                        ' brightness.
                        Hue = Nothing
                        Sat = Nothing
                        Bri = Nothing
                    End If

                End If
            End If

        ElseIf Type = ApiSubTypes.Group Then
            ' For groups the conversion runs once, as soon as any member lamp needs xy; the
            ' missing values come from the group's cached state, and the whole group then receives
            ' xy, including members that accept hue/sat.
            If Hue IsNot Nothing OrElse Sat IsNot Nothing Then
                ' If hue or sat is not provided use existing values
                Dim group As HueDataSet.MyGroupsTableRow = MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID)
                For Each light As String In group.Lights
                    ' A member light without a row in MyLightsTable has no lamp type to read, so
                    ' the lookup must succeed for every listed light.
                    Dim lampType As HueDataSet.LampTypesTableRow = MyLightsTable.FindByBridgeSerialID(group.BridgeSerial, light).LampTypesTableRow
                    If lampType IsNot Nothing AndAlso Not lampType.HueEnabled AndAlso lampType.xyEnabled Then
                        If Hue Is Nothing Then Hue = group.state.hue
                        If Sat Is Nothing Then Sat = group.state.sat
                        If Bri Is Nothing Then Bri = group.state.bri
                        ' convert hue and sat to xy
                        Dim C As New ConvertColor(Hue, Sat, Bri, True, "C")
                        xy = C.xy
                        Hue = Nothing
                        Sat = Nothing
                        Bri = Nothing
                        Exit For
                    End If
                Next
            End If
        End If

        Try

            ' The type check comes after the conversions above, which do nothing for types other
            ' than Light and Group.
            If Type <> ApiSubTypes.Light AndAlso Type <> ApiSubTypes.Group Then
                Log("SetLights Called with wrong type of device; Setlights canceled " & Type, LogLevel._Error)
                Exit Sub
            End If

            ' Transition and Speed do not count here, so a call carrying only Transition is
            ' canceled. Alert and Effect may already be "none" from the light branch, which lets a
            ' call without parameters on a light with an active alert or effect go through and
            ' clear it.
            If IsNothing(Lon) And IsNothing(Bri) And IsNothing(Hue) And IsNothing(Sat) And IsNothing(ct) And IsNothing(Alert) And IsNothing(Effect) And IsNothing(xy) Then
                Log(" Missing parameters; SetLights canceled", LogLevel._Error)
                Exit Sub
            End If


            ' bridge was looked up before the Try; a serial without a row reaches this check and
            ' stops here.
            If bridge Is Nothing Then
                Log("Command send for unknown bridge; SetLigts canceled", LogLevel._Error)
                Exit Sub
            End If

            ' Reachable is read from the bridge row; no request is attempted for a bridge marked
            ' unreachable.
            If Not bridge.Reachable Then
                Log("Bridge " & bridge.Name & " not reachable; SetLights canceled", LogLevel.Warning)
                Exit Sub
            End If


            ' Auto-on applies only when Lon is Nothing and no real alert is requested. With
            ' NotOnForHueSatCT True, only a brightness change turns the device on; a call with
            ' just ct leaves on unset here. The device is switched on when its row or cached state
            ' is missing or the cached state shows off.
            If Lon Is Nothing AndAlso (Alert Is Nothing OrElse Alert = "none") Then
                If NotOnForHueSatCT = False OrElse (NotOnForHueSatCT And Bri IsNot Nothing) Then
                    If Type = ApiSubTypes.Light Then
                        If Not (MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID) IsNot Nothing AndAlso MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state IsNot Nothing) OrElse MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state.on = False Then CommandStateSet.on = True
                    End If
                    If Type = ApiSubTypes.Group Then
                        If Not (MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID) IsNot Nothing AndAlso MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state IsNot Nothing) OrElse MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state.on = False Then CommandStateSet.on = True
                    End If
                End If
            ElseIf Lon IsNot Nothing Then
                CommandStateSet.on = Lon
            End If

            ' on is nullable: Not Nothing yields Nothing, which If treats as False, so the Else
            ' branch runs both for True and for unset; only an explicit False takes the first
            ' branch and sends just the transition.
            If Not CommandStateSet.on Then
                If Not IsNothing(Transition) Then CommandStateSet.transitiontime = Transition

            Else
                If Not IsNothing(Transition) Then CommandStateSet.transitiontime = Transition
                ' Any value still Nothing at this point stays unset in the StateSet.
                CommandStateSet.bri = Bri
                CommandStateSet.hue = Hue
                CommandStateSet.sat = Sat
                CommandStateSet.ct = ct
                CommandStateSet.xy = xy
                CommandStateSet.alert = Alert
                CommandStateSet.effect = Effect
            End If

            If Type = ApiSubTypes.Light Then
                SetState(Type, IDKey, CommandStateSet)
                ' After a light command, a BecameUnregistered flag on this bridge's cache, as set
                ' when a bridge rejects the user in SendJsonCommand or GetJsonCommand, triggers
                ' BridgeBecameUnregistered; group commands skip this check.
                If bridge.Philips AndAlso HueBridgeCaches(bridge.BridgeSerial).BecameUnregistered Then BridgeBecameUnregistered(MyBridgesTable.FindByBridgeSerial(IDKey.BridgeSerial))
                If bridge.deCONZ AndAlso DeConzBridgeCaches(bridge.BridgeSerial).BecameUnregistered Then BridgeBecameUnregistered(MyBridgesTable.FindByBridgeSerial(IDKey.BridgeSerial))

            ElseIf Type = ApiSubTypes.Group Then

                SetState(Type, IDKey, CommandStateSet)
            End If


        Catch ex As Exception
            ' Exceptions end the call with an error log entry; nothing is rethrown to the caller.
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a relative change of brightness, hue, saturation or colour temperature. The step is
    ''' incValue when it is positive, otherwise the matching Standard constant, negated when Up is
    ''' False: DimBri with Up False and incValue 0 gives minus StandardDim, and Up True with
    ''' incValue 10 gives plus 10.
    ''' </summary>
    Friend Shared Sub DimLights(Type As ApiSubTypes, IDKey As IDKey, DimBri As Boolean, DimHue As Boolean, DimSat As Boolean, DimCT As Boolean, Up As Boolean, Optional incValue As Integer = 0)
        'Used to start a color transition
        Dim CommandStateSet As New StateSet
        Dim bridge As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(IDKey.BridgeSerial)

        Log("starting", LogLevel.Verbose)
        Try

            If Type <> ApiSubTypes.Light AndAlso Type <> ApiSubTypes.Group Then
                ' Unlike SetLights, the failures before the Try in this method are logged at
                ' normal level rather than as errors.
                Log("SetLights: Error: SetLights Called with wrong type of device; Setlights canceled " & Type, LogLevel.Normal)
                Exit Sub
            End If

            If bridge Is Nothing Then
                Log("Command send for unknown bridge; SetLigts canceled", LogLevel.Normal)
                Exit Sub
            End If

            If Not bridge.Reachable Then
                Log("Bridge " & bridge.Name & " not reachable; SetLights canceled", LogLevel.Normal)
                Exit Sub
            End If

            Dim currentURL As String = MyBridgesTable.FindByBridgeSerial(IDKey.BridgeSerial).BaseURL

            If Type = ApiSubTypes.Light Then
                ' A light gets on True only if its cache says off; otherwise on stays Nothing, and
                ' SetState sets it True anyway when no alert is set. Groups always get on True.
                If MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state.on = False Then CommandStateSet.on = True
            Else
                CommandStateSet.on = True
            End If
            ' Every dim command uses TransitionOn_Off as its transition time, whatever the step.
            CommandStateSet.transitiontime = TransitionOn_Off
            Dim H, S, B As Integer

            ' deCONZ without DimCT computes an absolute target from cached values instead of using
            ' inc fields: bri, sat and hue from a light's state or a group's action. Select Case
            ' True applies only the first true flag in the order Bri, Sat, Hue; for example cached
            ' bri 100 with DimBri, Up and incValue 20 gives bri 120.
            If bridge.deCONZ And Not DimCT Then
                H = 0 : S = 0 : B = 0
                If Type = ApiSubTypes.Light Then
                    B = MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state.bri
                    S = MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state.sat
                    H = MyLightsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).state.hue
                Else
                    B = MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).action.bri
                    S = MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).action.sat
                    H = MyGroupsTable.FindByBridgeSerialID(IDKey.BridgeSerial, IDKey.ID).action.hue
                End If
                Select Case True
                    Case DimBri : CommandStateSet.bri = B + If(Up, If(incValue > 0, incValue, StandardDim), If(incValue > 0, incValue, StandardDim) * -1)
                    Case DimSat : CommandStateSet.sat = S + If(Up, If(incValue > 0, incValue, StandardSat), If(incValue > 0, incValue, StandardSat) * -1)
                    Case DimHue : CommandStateSet.hue = H + If(Up, If(incValue > 0, incValue, StandardHue), If(incValue > 0, incValue, StandardHue) * -1)
                End Select

                Log("Deconz dim action Hue=" & H & " Should change to " & If(Up, If(incValue > 0, incValue, StandardHue), If(incValue > 0, incValue, StandardHue) * -1), LogLevel.Verbose)
            Else

                ' Other bridges, and deCONZ when DimCT is set, get one inc field for each true
                ' flag, so several properties can move in the same command.
                If DimBri Then
                    CommandStateSet.bri_inc = If(Up, If(incValue > 0, incValue, StandardDim), If(incValue > 0, incValue, StandardDim) * -1)
                End If

                If DimHue Then
                    CommandStateSet.hue_inc = If(Up, If(incValue > 0, incValue, StandardHue), If(incValue > 0, incValue, StandardHue) * -1)
                End If

                If DimSat Then
                    CommandStateSet.sat_inc = If(Up, If(incValue > 0, incValue, StandardSat), If(incValue > 0, incValue, StandardSat) * -1)
                End If

                If DimCT Then
                    CommandStateSet.ct_inc = If(Up, If(incValue > 0, incValue, StandardCT), If(incValue > 0, incValue, StandardCT) * -1)
                End If
            End If
            ' DisplayObjectInfo output shows the finished StateSet before it is queued.
            If TrSwitchAll.TraceVerbose Then Log(DisplayObjectInfo(CommandStateSet), LogLevel.Verbose)
            SetState(Type, IDKey, CommandStateSet)

        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the state for a group or light
    ''' </summary>
    ''' <param name="Type">
    ''' Type of device
    ''' </param>
    ''' <param name="idkey">
    ''' ID of device
    ''' </param>
    ''' <param name="StateSet">
    ''' Stateset that should be changed
    ''' </param>
    ''' <remarks></remarks>
    Friend Shared Sub SetState(Type As ApiSubTypes, idkey As IDKey, StateSet As StateSet)
        ' SetState rewrites the StateSet before queueing: an off command keeps on, transition, xy
        ' and alert but drops effect, scene, bri, ct, sat, hue and colorloopspeed. Otherwise xy
        ' wins over ct, and ct wins over hue and sat.
        Dim url As String = MyBridgesTable.FindByBridgeSerial(idkey.BridgeSerial).BaseURL

        ' When off; only on should be set
        If StateSet.on = False Then
            StateSet.effect = Nothing
            StateSet.scene = Nothing
            StateSet.bri = Nothing
            StateSet.ct = Nothing
            StateSet.sat = Nothing
            StateSet.hue = Nothing
            StateSet.colorloopspeed = Nothing
        ElseIf StateSet.xy IsNot Nothing Then
            ' Example: with xy and ct both set, ct, sat and hue are cleared and only xy remains as
            ' the colour.
            StateSet.ct = Nothing
            StateSet.sat = Nothing
            StateSet.hue = Nothing
        ElseIf StateSet.ct IsNot Nothing Then
            StateSet.sat = Nothing
            StateSet.hue = Nothing
        End If


        ' A command with neither on nor alert is always queued with on True, so a plain attribute
        ' change that reaches this point also switches the light or group on.
        If StateSet.on Is Nothing AndAlso StateSet.alert Is Nothing Then StateSet.on = True
        ' Lights are addressed on /lights/{ID}/state and groups on /groups/{ID}/action, both under
        ' the bridge's BaseURL.
        If Type = ApiSubTypes.Light Then url = url & "/lights/" & idkey.ID & "/state" Else url = url & "/groups/" & idkey.ID & "/action"

        ' command is not declared in this method; the queue entry carries the URL, the trimmed
        ' state set and the device type.
        command = New CommandQueuePUT With {.url = url, .StateSet = StateSet, .type = Type}

        ' Nothing is sent here; the command waits on the queue kept under this bridge serial, and
        ' BridgeCommandQueue must already hold an entry for that serial.
        BridgeCommandQueue(idkey.BridgeSerial).EnQueue(command)

    End Sub

#End Region

    ''' <summary>
    ''' Sends a webrequest to the Hue bridge
    ''' </summary>
    ''' <param name="uri">
    ''' The requested uri
    ''' </param>
    ''' <param name="jsonDataBytes">
    ''' For get requests empty byte array; Else fill with databytes to send
    ''' </param>
    ''' <param name="contentType">
    ''' Content type of the message. Used "application/json"
    ''' </param>
    ''' <param name="method">
    ''' Method used to send the message. Can be "GET", "POST", "PUT" or "DELETE"
    ''' </param>
    ''' <returns>
    ''' The message retuned by the bridge device
    ''' </returns>
    ''' <remarks></remarks>
    Friend Shared Function SendRequest(ByVal uri As Uri, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String) As String

        Dim StopwatchB As New Stopwatch

        StopwatchB.Start()

        ' Clearing DefaultWebProxy and then copying it onto the request sends traffic directly to
        ' the bridge without any system proxy.
        Net.WebRequest.DefaultWebProxy = Nothing

        ' These ServicePointManager settings are process-wide: up to 20 concurrent connections per
        ' host, and request bodies are sent without first waiting for an HTTP 100-Continue reply.
        Net.ServicePointManager.DefaultConnectionLimit = 20
        Net.ServicePointManager.Expect100Continue = False

        Dim request As Net.WebRequest = Net.WebRequest.Create(uri)


        request.ContentType = contentType
        request.Method = method
        request.Proxy = Net.WebRequest.DefaultWebProxy


        ' ContentLength is the byte count of the body; for GET the bytes are never written, so
        ' callers pass an empty array.
        request.ContentLength = jsonDataBytes.Length
        If method <> "GET" Then
            Dim requestStream As IO.Stream = request.GetRequestStream()
            Try
                requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                requestStream.Flush()
            Finally
                requestStream.Close()
            End Try

            ' The elapsed time of the upload is logged only when both info and verbose tracing are
            ' on; the stopwatch restarts for the response part.
            If TrSwitchAll.TraceInfo Then
                StopwatchB.Stop()
                If TrSwitchAll.TraceVerbose Then Log("PUT total took " & StopwatchB.ElapsedMilliseconds, LogLevel.Verbose)
                StopwatchB.Restart()
            End If

        End If

        ' GetResponse throws a WebException for HTTP error statuses, timeouts and receive
        ' failures; this method does not catch it, so SendJsonCommand and GetJsonCommand handle
        ' those cases.
        Dim webResponse As Net.WebResponse = request.GetResponse()
        Dim response As String
        Try
            Dim webStream As IO.Stream = webResponse.GetResponseStream()

            Dim responseReader As New IO.StreamReader(webStream)
            ' The whole response body is read as one string before the response is closed in the
            ' Finally block.
            response = responseReader.ReadToEnd()


            responseReader.Close()
        Finally
            webResponse.Close()
        End Try
        StopwatchB.Reset()

        Return response

    End Function

    ''' <summary>
    ''' Sends a command to the bridge as a json, identifies errors
    ''' </summary>
    ''' <param name="URL">
    ''' URL for the command
    ''' </param>
    ''' <param name="Command">
    ''' Object to be exported to json to sent to the bridge
    ''' </param>
    ''' <param name="method">
    ''' Method used: GET, POST, PUT or DELETE
    ''' </param>
    ''' <param name="ResultObject">
    ''' Results of the command
    ''' </param>
    ''' <returns>
    ''' A resultcode after the command
    ''' </returns>
    ''' <remarks></remarks>
    Friend Shared Function SendJsonCommand(URL As String, Command As Object, method As String, Optional ByRef ResultObject As LanvalinStructures.ReturnResultJson = Nothing) As Integer

        ' Result codes: -1 when the network flag is off or the request fails, 0 after a receive
        ' failure, otherwise the code returned by CheckJsonResult, such as JSONErrorCode.Success.
        Dim errorcode As Integer
        Dim json As String = Nothing
        Dim data As String
        ' The Uri is built before the Try, so a malformed URL throws to the caller instead of
        ' returning -1.
        Dim uri = New Uri(URL)
        Dim sb As New Stopwatch


        data = ""
        Try

            If NetworkAvailable = False Then
                Return -1
            End If

            If TrSwitchAll.TraceVerbose Then Log("SendJsonCommand: Sending command " & method & " " & TimeOfDay, LogLevel.Verbose)

            If TrSwitchAll.TraceInfo Then sb.Start()
            Dim jsonsetting As New Newtonsoft.Json.JsonSerializerSettings

            ' NullValueHandling.Ignore leaves members that are Nothing out of the JSON, which is
            ' how callers send partial updates such as a rename that carries only a name.
            jsonsetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            json = Newtonsoft.Json.JsonConvert.SerializeObject(Command, Newtonsoft.Json.Formatting.None, jsonsetting)


            If TrSwitchAll.TraceVerbose Then Log("SendJsonCommand: " & URL & " " & Chr(13) & Chr(10) & json.ToString, LogLevel.Verbose)

            Dim jsonDataBytes As Byte() = Text.Encoding.UTF8.GetBytes(json)

            data = SendRequest(uri, jsonDataBytes, "application/json", method)

            If TrSwitchAll.TraceInfo Then
                sb.Stop()
                If TrSwitchAll.TraceVerbose Then Log("Sendrequest total " & sb.ElapsedMilliseconds & " Thread:" & Threading.Thread.CurrentContext.ContextID, LogLevel.Verbose)
                sb.Reset()
            End If

            ' CheckJsonResult fills ResultObject and yields the code of the last entry in the
            ' reply list.
            errorcode = CheckJsonResult(data, ResultObject)
            If TrSwitchAll.TraceVerbose Then Log(errorcode, LogLevel.Verbose)

            Select Case errorcode
                Case JSONErrorCode.Success
                Case JSONErrorCode.UnAuthorizedUser
                    Dim ipaddress As String = URL.Replace("http://", "")
                    ipaddress = Left(ipaddress, InStr(ipaddress, "/") - 1)
                    If ipaddress.Contains(":") Then ipaddress = ipaddress.Split(":"c)(0)
                    Dim bridge As HueDataSet.MyBridgesTableRow
                    Try
                        ' First throws when no bridge row has that address; the empty catch then
                        ' drops the flag update silently.
                        bridge = MyBridgesTable.Select("ipaddress='" & ipaddress & "'").First
                        If bridge.Philips Then HueBridgeCaches(bridge.BridgeSerial).BecameUnregistered = True
                        If bridge.deCONZ Then DeConzBridgeCaches(bridge.BridgeSerial).BecameUnregistered = True
                    Catch ex As Exception

                    End Try
                Case JSONErrorCode.DeviceIsOff
                    ' Command is late bound, so alert and on are read and set by name on whatever
                    ' object was passed. The repeat sends the same object with on True; its result
                    ' is not used, and this call still returns DeviceIsOff.
                    If Command.alert Is Nothing Then
                        Command.on = True
                        If TrSwitchAll.TraceVerbose Then Log("SendJsonCommand repeating command due to deviceoff situation: " & LanvalinEnums.GetDescription(CType(errorcode, JSONErrorCode)), LogLevel.Verbose)
                        SendJsonCommand(URL, Command, method)
                    Else
                        If TrSwitchAll.TraceVerbose Then Log("SendJsonCommand device off still with alert; reply from bridge: " & LanvalinEnums.GetDescription(CType(errorcode, JSONErrorCode)), LogLevel.Verbose)
                    End If

                Case JSONErrorCode.UnavailableResource
                    Log("Addressed an unavailable resource, ignoring command", LogLevel.Debug)
                Case JSONErrorCode.NoPortalConnection
                    Log("No portal connection available for bridge.", LogLevel.Debug)
                ' InvalidUpdateState is accepted silently, in the same way as Success.
                Case JSONErrorCode.InvalidUpdateState
                Case Else
                    ' If describing the code throws, the raw number is logged instead; verbose
                    ' tracing then adds the URL, the JSON sent and the reply.
                    Try
                        Log("SendJsonCommand unexpected reply from bridge: " & LanvalinEnums.GetDescription(CType(errorcode, JSONErrorCode)), LogLevel.Warning)
                    Catch ex As Exception
                        Log("Unexpected result returned on json command: " & errorcode, LogLevel.Warning)
                    End Try
                    If TrSwitchAll.TraceVerbose = True Then
                        Log("URL used:" & URL, LogLevel.Verbose)
                        Log(method & " Command send was " & json, LogLevel.Verbose)
                        Log(data.ToString, LogLevel.Verbose)
                    End If
            End Select

            If TrSwitchAll.TraceVerbose Then Log("SendJsonCommand: ready Sending command " & method & " " & Now, LogLevel.Verbose)

        Catch ex As Net.Sockets.SocketException
            ' Socket errors return -1 without any log entry.
            Return -1
        Catch ex As Net.WebException

            ' An HTTP 403 marks the first bridge row with the URL's host as unregistered and logs
            ' a request to re-register; other protocol errors fall through to the -1 below.
            If ex.Status = Net.WebExceptionStatus.ProtocolError Then
                If CType(ex.Response, Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.Forbidden Then
                    Dim ipaddress As String = URL.Replace("http://", "")
                    ipaddress = Left(ipaddress, InStr(ipaddress, "/") - 1)
                    If ipaddress.Contains(":") Then ipaddress = ipaddress.Split(":"c)(0)
                    Dim bridge As HueDataSet.MyBridgesTableRow
                    Try
                        Dim linerow As HueDataSet.MyBridgesTableRow() = MyBridgesTable.Select("ipaddress='" & ipaddress & "'")
                        For Each bridge In linerow
                            If bridge.Philips Then HueBridgeCaches(linerow(0).BridgeSerial).BecameUnregistered = True
                            If bridge.deCONZ Then DeConzBridgeCaches(bridge.BridgeSerial).BecameUnregistered = True 'find first, send message first time for each online.
                            Log("Bridge " & bridge.Name & " lost its registration. Please reregister.", LogLevel.Normal)
                            Exit For
                        Next
                    Catch ex2 As Exception

                    End Try
                End If
            End If
            ' A receive failure returns 0 rather than -1, so callers comparing with Success treat
            ' it as neither success nor hard failure.
            If ex.Status = Net.WebExceptionStatus.ReceiveFailure Then
                Log("There was an issue receving the answer from the bridge, should be ok still", LogLevel.Debug)
                If TrSwitchAll.TraceVerbose Then
                    Log(ex.Message, LogLevel.Verbose)
                    Log(GetExceptionInfo(ex), LogLevel.Verbose)
                End If
                Return 0
            End If
            ' After a timeout or a 403, -1 is returned, as for other failed requests.
            If ex.Status = Net.WebExceptionStatus.Timeout Then
                Log("There was an timeout sending the request to the bridge, command ignored", LogLevel.Warning)
            End If
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return -1

        Catch ex As Exception
            ' Any other exception, including one raised while parsing the reply in
            ' CheckJsonResult, is logged and gives -1.
            Log("Command for SendJsonCommand failed " & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then
                Log(URL, LogLevel.Verbose)
                Log(" -- " & Command.GetType.ToString, LogLevel.Verbose)
                Log(" -- " & method, LogLevel.Verbose)
                Log(" -- " & data, LogLevel.Verbose)
                Log(" -- " & errorcode, LogLevel.Verbose)
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End If

            Return -1
        End Try

        Return errorcode

    End Function

    ''' <summary>
    ''' Send a get request command and convert the result to an object
    ''' </summary>
    ''' <param name="URL">
    ''' URL command
    ''' </param>
    ''' <param name="ReqObject">
    ''' Used to cast an object to the requested type
    ''' </param>
    ''' <param name="Dict">
    ''' Used for correct casting of a dictionary of resource
    ''' </param>
    ''' <param name="Type">
    ''' Used for correct casting of a dictionary of resource into a specific resource
    ''' </param>
    ''' <returns>
    ''' Result of the resource request
    ''' </returns>
    ''' <remarks></remarks>
    Friend Shared Function GetJsonCommand(URL As String, ReqObject As Object, Optional ByVal Dict As Boolean = False, Optional ByVal Type As String = "") As Object

        Dim data As String = Nothing
        Dim cmd As Object = Nothing
        ' As in SendJsonCommand, a malformed URL throws here, outside the Try.
        Dim uri = New Uri(URL)
        Try
            If NetworkAvailable = False Then
                ' With the network flag off, no request is made and the caller gets Nothing.
                Return Nothing
            End If

            ' GET sends no body; the empty byte array only sets ContentLength to zero.
            Dim jsonDataBytes As Byte() = Text.Encoding.UTF8.GetBytes("")
            data = SendRequest(uri, jsonDataBytes, "application/json", "GET")
            ' Replies that do not start with { or [ give Nothing without any log entry.
            If Not data.StartsWith("{") And Not data.StartsWith("[") Then
                Return Nothing
            End If

            ' The text "unauthorized user" anywhere in the reply flags the first matching bridge
            ' row's cache as unregistered and returns Nothing before any deserializing.
            If data.IndexOf("unauthorized user") <> -1 Then
                If TrSwitchAll.TraceVerbose Then Log("Unregistered bridge found " & data, LogLevel.Verbose)
                Dim ipaddress As String = URL.Replace("http://", "")
                ipaddress = Left(ipaddress, InStr(ipaddress, "/") - 1)
                If ipaddress.Contains(":") Then ipaddress = ipaddress.Split(":"c)(0)
                Dim bridge As HueDataSet.MyBridgesTableRow
                Try

                    Dim linerow As HueDataSet.MyBridgesTableRow() = MyBridgesTable.Select("ipaddress='" & ipaddress & "'")
                    For Each bridge In linerow
                        If bridge.Philips Then HueBridgeCaches(linerow(0).BridgeSerial).BecameUnregistered = True
                        If bridge.deCONZ Then DeConzBridgeCaches(bridge.BridgeSerial).BecameUnregistered = True 'find first, send message first time for each online.
                        Exit For
                    Next
                Catch ex2 As Exception
                End Try
                Return Nothing
            End If

            ' With Dict True, Type picks the target: most names deserialize a dictionary keyed by
            ' resource ID, "capabilitie" a single Capabilities object, and "TouchLink" returns the
            ' raw reply text; unknown names give Nothing.
            If Dict Then
                Select Case Type
                    Case "hueLight"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Hue.Light))(data)
                    Case "hueGroup"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Hue.Group))(data)
                    Case "hueSensor"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Hue.Sensor))(data)
                    Case "Rule"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Rule))(data)
                    Case "hueBridgeScene"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Hue.BridgeScene))(data)
                    Case "capabilitie"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.Capabilities)(data)
                    Case "deCONZLight"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, DeCONZ.Light))(data)
                    Case "deCONZGroup"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, DeCONZ.Group))(data)
                    Case "deCONZSensor"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, DeCONZ.Sensor))(data)
                    Case "deCONZBridgeScene"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, DeCONZ.BridgeScene))(data)
                    Case "TouchLink"
                        Return data
                    Case Else
                        If TrSwitchAll.TraceVerbose Then Log("Unknown type found Type:'" & Type & "' " & data, LogLevel.Verbose)
                        Log("unexpected Type: " & Type, LogLevel._Error)
                        Return Nothing
                End Select

            Else
                ' Otherwise the runtime type name of ReqObject chooses the target, with nested
                ' types written as Outer+Inner, for example "HSPI_LanvalinHue.Hue+Light".
                ' ReqObject's contents are ignored and a new object is returned, so a type not
                ' listed here always yields Nothing.
                Select Case ReqObject.GetType.ToString
                    Case "HSPI_LanvalinHue.Hue+Bridge"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.bridge)(data)
                    Case "HSPI_LanvalinHue.Hue+Light"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.Light)(data)
                    Case "HSPI_LanvalinHue.Hue+BridgeConfig"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.BridgeConfig)(data)
                    Case "HSPI_LanvalinHue.Hue+Group"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.Group)(data)
                    Case "HSPI_LanvalinHue.Hue+Sensor"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.Sensor)(data)
                    Case "HSPI_LanvalinHue.Rule"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Rule)(data)
                    Case "HSPI_LanvalinHue.Hue+BridgeScene"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.BridgeScene)(data)
                    Case "HSPI_LanvalinHue.Hue+BridgeCacheBase"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.BridgeCacheBase)(data)
                    Case "HSPI_LanvalinHue.Hue+capabilitie"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hue.Capabilities)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+Bridge"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.Bridge)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+Light"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.Light)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+BridgeConfig"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.BridgeConfig)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+Group"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.Group)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+Sensor"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.Sensor)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+BridgeScene"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.BridgeScene)(data)
                    Case "HSPI_LanvalinHue.DeCONZ+BridgeCacheBase"
                        cmd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.BridgeCacheBase)(data)
                    Case Else
                        Log("unexpected object type found " & ReqObject.GetType.ToString & Chr(13) & Chr(10) & " Get result: " & data, LogLevel.Verbose)
                        Log("unexpected object: " & ReqObject.GetType.ToString, LogLevel._Error)
                        Return Nothing
                End Select
            End If
            Return cmd
        Catch ex As Newtonsoft.Json.JsonReaderException
            ' JSON that does not fit the target type is logged and gives Nothing, with the raw
            ' reply added only under verbose tracing.
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then
                Log("GetJsoncommand: Error reading details -  " & ReqObject.GetType.ToString & Chr(13) & Chr(10) & " Get result: " & data, LogLevel.Verbose)
                Log("GetJsoncommand: Error reading response- " & data, LogLevel.Verbose)
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End If
            Return Nothing
        Catch ex As Net.Sockets.SocketException
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            ' Socket errors give Nothing, logged only under verbose tracing.
            Return Nothing
        Catch ex As Net.WebException
            ' A 403 flags the bridge in the same way as in SendJsonCommand; every web exception
            ' ends with Nothing.
            If ex.Status = Net.WebExceptionStatus.ProtocolError Then
                If CType(ex.Response, Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.Forbidden Then
                    Dim ipaddress As String = URL.Replace("http://", "")
                    ipaddress = Left(ipaddress, InStr(ipaddress, "/") - 1)
                    If ipaddress.Contains(":") Then ipaddress = ipaddress.Split(":"c)(0)
                    Dim bridge As HueDataSet.MyBridgesTableRow
                    Try
                        Dim linerow As HueDataSet.MyBridgesTableRow() = MyBridgesTable.Select("ipaddress='" & ipaddress & "'")
                        For Each bridge In linerow
                            If bridge.Philips Then HueBridgeCaches(linerow(0).BridgeSerial).BecameUnregistered = True 'find first, send message first time for each online.
                            If bridge.deCONZ Then DeConzBridgeCaches(bridge.BridgeSerial).BecameUnregistered = True 'find first, send message first time for each online.
                            Log("Bridge " & bridge.Name & " lost its registration. Please reregister.", LogLevel.Normal)
                            Exit For
                        Next
                    Catch ex2 As Exception

                    End Try
                End If
            End If
            Return Nothing
        Catch ex As Exception
            ' Any other failure is logged as an error and also gives Nothing, so callers must be
            ' ready for Nothing from every path.
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then
                Log(ReqObject.GetType.ToString & Chr(13) & Chr(10) & " Get result: " & data, LogLevel.Verbose)
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End If
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the result of a Json command
    ''' </summary>
    ''' <param name="s">
    ''' The returned result message
    ''' </param>
    ''' <param name="ResultObject">
    ''' The result object used to return the results
    ''' </param>
    ''' <returns>
    ''' A resultcode of the handled message
    ''' </returns>
    ''' <remarks></remarks>
    Private Shared Function CheckJsonResult(s As String, ByRef ResultObject As LanvalinStructures.ReturnResultJson) As Integer
        'Error examples
        'unauthroized = [{"error":{"type":1,"address":"","description":"unauthorized user"}}]
        'success =         [{"success":{"/hue_smart_plug/state/on":true}}]
        'success create group [{"success":{"id":"1"}}]
        'Success = error 0
        Dim result As Integer = 0

        Dim list As List(Of JsonResultDetail)

        ' The reply is parsed outside the Try, so a body that is not a JSON array throws to the
        ' caller; SendJsonCommand then returns -1.
        list = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of JsonResultDetail))(s)
        If TrSwitchAll.TraceVerbose Then Log(s, LogLevel.Verbose)
        Try
            ' ResultObject is ByRef and receives the full parsed list, and after the loop the
            ' final code as well.
            ResultObject.JsonResult = list
            ' Each entry overwrites result, so the last entry decides: [success, error X] yields
            ' X, while [error X, success] yields Success; an empty list yields 0.
            For Each r In list
                If r.Ok Then
                    result = JSONErrorCode.Success
                Else
                    ' ParameterNotAvailable errors are logged at debug level but still become the
                    ' result; the DeviceIsOff and UnAuthorizedUser branches assign the same value
                    ' as the general case.
                    If r.error.type <> JSONErrorCode.ParameterNotAvailable Then
                        If r.error.type = JSONErrorCode.DeviceIsOff Then
                            result = JSONErrorCode.DeviceIsOff
                        Else
                            If r.error.type = JSONErrorCode.UnAuthorizedUser Then
                                result = JSONErrorCode.UnAuthorizedUser
                            Else
                                result = r.error.type
                            End If
                        End If
                    Else
                        Log("Warning: sending bridge command: type:" & r.error.type & " address:" & r.error.address & " description:" & r.error.description, LogLevel.Debug)
                        result = r.error.type
                    End If
                End If

            Next

            ResultObject.rc = result
            Return result
        Catch ex As Exception
            Log(s, LogLevel.Warning)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            ' Returns -1 when walking the list fails, for instance when the reply was the JSON
            ' literal null and list is Nothing.
            Return -1
        End Try

    End Function

End Class
