' Starts the plugin and keeps light, group and sensor capabilities in step with the bridges,
' working on the shared in-memory tables held by LanvalinProperties. On its first call InitPlugin
' loads imports, bridges and devices. On every call it refreshes each reachable registered bridge
' and then runs CheckLampTypes and Groupscheck, in that order. Groupscheck decides each group's
' Hue, saturation and colour temperature devices from the LampTypes rows that CheckLampTypes
' creates. A summary of lights, groups, sensors, scenes, presets and animations then goes to the
' HomeSeer log.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports System.Web

Imports Scheduler
Imports System.Reflection

Partial Module HueTools


    ''' <summary>
    ''' Returns LanvalinProperties.PluginInited rather than a local flag, so the result reflects the
    ''' shared state after whatever steps completed.
    ''' </summary>
    Friend Function InitPlugin() As Boolean

        ' A Static local keeps its value between calls, so the import, bridge and device
        ' initialisation runs only on the first call; later calls go straight to the device
        ' checks.
        Static blInit As Boolean = True
        Dim blFirstRun As Boolean = False
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(" starting", LogLevel.Verbose)
        Try
            If blInit Then
                utils.Log("InitPlugin: initial checks", LogLevel.Debug)
                BridgeApi.CheckNewImports()
                MyBridges.Init()
                InitDevices()
                blFirstRun = True
                blInit = False
            End If
            Log("Starting Device checks", LogLevel.Debug)
            ' With no bridge rows at all, the plugin counts as initialised and returns at once,
            ' with no refresh and no report.
            If LanvalinProperties.MyBridgesTable.Rows.Count = 0 Then
                LanvalinProperties.PluginInited = True
                Return True
            End If
            ' Only registered bridges are used here, so this array can be empty even when the
            ' bridge table has rows.
            Dim myBridgesArray As HueDataset.MyBridgesTableRow() = MyBridges.GetRegisteredBridges
            If myBridgesArray.Count = 0 Then
                Log("InitPlugin:No registered bridge found; please register a bridge through the configuration page", LogLevel.Normal)
                LanvalinProperties.PluginInited = True
            Else
                Log(CStr(myBridgesArray.Count) & " registered bridge(s) found", LogLevel.Debug)

                LanvalinProperties.EndAllThreads = False
                For Each br As HueDataset.MyBridgesTableRow In myBridgesArray
                    ' Unreachable bridges are not refreshed, but they still get a report in the
                    ' loop below, based on whatever their table rows already hold.
                    If br.Reachable Then
                        Log("Refreshing Bridge " & br.Name, utils.LogLevel.Debug)
                        RefreshDevices(br)
                    End If
                Next
                ' Order matters: CheckLampTypes must run before Groupscheck. Groupcheck skips any
                ' light without a LampTypes row, so a new model left unchecked would not count
                ' towards its group's capabilities.
                CheckLampTypes()
                Groupscheck()
                ' PluginInited is set before the report, so an exception while logging still lets
                ' the function return True.
                LanvalinProperties.PluginInited = True
                'reporting info
                For Each MyBridgeRow As HueDataset.MyBridgesTableRow In myBridgesArray


                    hs.WriteLogEx("LanvalinHue", "==============================================================================================", "#009966")
                    hs.WriteLogEx("LanvalinHue", "-------------------------------------Bridge info ---------------------------------------------", "#660099")
                    ' Counts come from DataTable.Select filters on the bridge serial; for example,
                    ' three light rows with this BridgeSerial log "3 lights connected to bridge".
                    hs.WriteLogEx("LanvalinHue", CStr((LanvalinProperties.MyLightsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & "'")).Count) & " lights connected to bridge '" & MyBridgeRow.Name & "'", "#996600")
                    hs.WriteLogEx("LanvalinHue", CStr((LanvalinProperties.MyGroupsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & "'")).Count) & " Groups available on bridge '" & MyBridgeRow.Name & "'", "#996600")
                    hs.WriteLogEx("LanvalinHue", "Bridge " & MyBridgeRow.Name & " is at version " & MyBridgeRow.swversion & " of type " & MyBridgeRow.modelid & If(MyBridgeRow.deCONZ, " on a " & MyBridgeRow.devicename, ""), "#996600")
                    ' reportSensor counts how many known sensor types have at least one row on
                    ' this bridge; the scene count is logged only when that count is above zero.
                    Dim reportSensor As Integer = 0
                    For Each sensor As HueDataset.SensorTypesTableRow In LanvalinProperties.SensorTypesTable.Rows
                        ' Each sensor type is checked against this bridge's sensor rows; "ref > 0"
                        ' picks out the rows that already have a HomeSeer device.
                        If (LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "'")).Count > 0 Then
                            reportSensor += 1
                            ' If no sensor of this type has a device, only the total is logged;
                            ' otherwise the count with devices is added, e.g. "4 ... with 2
                            ' supporting HS device(s)".
                            If (LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "' AND ref > 0")).Count = 0 Then
                                hs.WriteLogEx("LanvalinHue", CStr((LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "'")).Count) & " " & sensor.commonname & " found on bridge '" & MyBridgeRow.Name & "'", "#996600")
                            Else
                                hs.WriteLogEx("LanvalinHue", CStr((LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "'")).Count) & " " & sensor.commonname & "(s) found on bridge '" & MyBridgeRow.Name & "' with " & CStr((LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "' AND ref > 0")).Count) & " supporting HS device(s) ", "#996600")
                            End If
                        End If
                    Next
                    If reportSensor > 0 Then
                        hs.WriteLogEx("LanvalinHue", CStr((LanvalinProperties.MyBridgeSceneTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & "'")).Count) & " BridgeScenes availabe on '" & MyBridgeRow.Name & "'", "#996600")
                    End If
                    ' With verbose tracing on, the same bridge report is repeated into the
                    ' plugin's own log, so reportSensor is reset to count again.
                    If TrSwitchAll.TraceVerbose Then
                        utils.Log("==============================================================================================", LogLevel.Verbose)
                        utils.Log(CStr((LanvalinProperties.MyLightsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & "'")).Count) & " lights connected to bridge '" & MyBridgeRow.Name & "'", LogLevel.Verbose)
                        utils.Log(CStr((LanvalinProperties.MyGroupsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & "'")).Count) & " Groups available on bridge '" & MyBridgeRow.Name & "'", LogLevel.Verbose)
                        reportSensor = 0
                        For Each sensor As HueDataset.SensorTypesTableRow In LanvalinProperties.SensorTypesTable.Rows
                            If (LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "'")).Count > 0 Then
                                reportSensor += 1
                                If (LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "' AND ref > 0")).Count = 0 Then
                                    utils.Log(CStr((LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "'")).Count) & " " & sensor.commonname & " found on bridge '" & MyBridgeRow.Name & "'", utils.LogLevel.Verbose)
                                Else
                                    utils.Log(CStr((LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "'")).Count) & " " & sensor.commonname & "(s) found on bridge '" & MyBridgeRow.Name & "' with " & CStr((LanvalinProperties.MySensorsTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & " ' AND Type ='" & sensor.Type & "' AND ref > 0")).Count) & " supporting HS device(s) ", utils.LogLevel.Verbose)
                                End If
                            End If
                        Next
                        If reportSensor > 0 Then
                            utils.Log(CStr((LanvalinProperties.MyBridgeSceneTable.Select("BridgeSerial='" & MyBridgeRow.BridgeSerial & "'")).Count) & " BridgeScenes availabe on '" & MyBridgeRow.Name & "'", utils.LogLevel.Verbose)
                        End If
                    End If

                Next

                hs.WriteLogEx("LanvalinHue", "-------------------------------------Plugin info ---------------------------------------------", "#660099")
                hs.WriteLogEx("LanvalinHue", CStr(LanvalinProperties.MyPresetsTable.Rows.Count) & " Presets available for use in the LanvalinHue plugin", "#996600")
                hs.WriteLogEx("LanvalinHue", CStr(LanvalinProperties.MyScenesTable.Rows.Count) & " Local scenes available for use in the LanvalinHue plugin", "#996600")
                hs.WriteLogEx("LanvalinHue", CStr(LanvalinProperties.Animations.Count) & " Animations available for use in this plugin", "#996600")
                If LanvalinProperties.UpdateDevice Then hs.WriteLogEx("LanvalinHue", "Device of reporting bridge and light firmware updates is enabled", "#996600")
                hs.WriteLogEx("LanvalinHue", "==============================================================================================", "#009966")

                ' When NeedConvertDimDevices reports pending work, the number of lights and groups
                ' whose RefBri is non-zero is shown as convertible.
                If NeedConvertDimDevices() Then
                    hs.WriteLogEx("LanvalinHue", " ================================ conversion waiting ================================ ", "#009966")
                    hs.WriteLogEx("LanvalinHue", "There are " & CStr(LanvalinProperties.MyLightsTable.Select("RefBri <> 0").Count) & " lights and " & CStr(LanvalinProperties.MyGroupsTable.Select("RefBri <> 0").Count) & " groups that can be converted (combining dim/on/off)", "#996600")
                    hs.WriteLogEx("LanvalinHue", "Please check the documentation for details   ", "#cc0000")
                    hs.WriteLogEx("LanvalinHue", " ================================ conversion waiting ================================ ", "#009966")
                End If
            End If
        Catch ex As Exception
            ' Any exception ends the run here, and the result is whatever PluginInited held at
            ' that moment, so a failure before it was set returns its earlier value.
            utils.Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        utils.Log("Config Done InitOK=" & CStr(LanvalinProperties.PluginInited), LogLevel.Debug)
        Return LanvalinProperties.PluginInited
    End Function
    ''' <summary>
    ''' Makes sure every light model seen on the bridges has a LampTypes row, which sets which
    ''' controls (brightness, ct, hue, xy) the light supports.
    ''' </summary>
    Public Sub CheckLampTypes()
        Dim newrow As HueDataSet.LampTypesTableRow = Nothing
        If TrSwitchAll.TraceVerbose Then utils.Log(" starting", LogLevel.Verbose)
        For Each lamp As HueDataSet.MyLightsTableRow In LanvalinProperties.MyLightsTable.Rows
            ' Lights without a model id are skipped, so they never get a type row and add nothing
            ' to group capabilities.
            If lamp.Modelid = "" Then Continue For
            'reference needed types here
            If lamp.LampTypesTableRow Is Nothing Then
                ' Flags that are not switched off below keep the new row's default values. For
                ' example, a "Color temperature light" gets Hue and xy disabled, while ct and
                ' brightness stay at their defaults.
                newrow = LanvalinProperties.LampTypesTable.NewLampTypesTableRow
                newrow.ModelID = lamp.Modelid
                If lamp.Type = "Color light" Then
                    newrow.ctEnabled = False
                End If
                If lamp.Type = "Extended color light" Then
                    'everything is fine

                End If
                If lamp.Type = "Dimmable light" Then
                    newrow.ctEnabled = False
                    newrow.HueEnabled = False
                    newrow.xyEnabled = False
                End If
                If lamp.Type = "Color temperature light" Then
                    newrow.HueEnabled = False
                    newrow.xyEnabled = False
                End If
                If lamp.Type = "Color light" Then newrow.ctEnabled = False
                If lamp.Type = "Dimmable light" Then
                    newrow.ctEnabled = False
                    newrow.HueEnabled = False
                    newrow.xyEnabled = False
                End If
                ' Plain on/off units have all four controls disabled, so they never make a group
                ' Hue or ct enabled.
                If lamp.Type = "On/Off plug-in unit" Or lamp.Type = "On/Off output" Then
                    newrow.BrightEnabled = False
                    newrow.ctEnabled = False
                    newrow.HueEnabled = False
                    newrow.xyEnabled = False
                End If
                If lamp.Type = "Unknown" Then utils.Log("Unknown lightype found: " & lamp.Name & " plugin will continue", utils.LogLevel.Normal)
                ' The row is added to the in-memory table and SQLiteFunctions.UpdateLampTypes is
                ' called right away; the warning below is logged each time a model is added this
                ' way.
                LanvalinProperties.LampTypesTable.AddLampTypesTableRow(newrow)
                SQLiteFunctions.UpdateLampTypes()
                utils.Log("Unknown lighttype found:" & lamp.Modelid & " Please report this type to plugin owner with extra information (color enabled, color temperature enabled etc.)?", LogLevel.Warning)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Only groups with a HomeSeer device (Ref not zero) are checked; groups without one get no
    ''' child devices.
    ''' </summary>
    Public Sub Groupscheck()
        For Each group As HueDataSet.MyGroupsTableRow In LanvalinProperties.MyGroupsTable.Rows
            If group.Ref <> 0 Then Groupcheck(group)
        Next
    End Sub

    ''' <summary>
    ''' Adds or removes a group's Hue/saturation and colour temperature child devices, depending on
    ''' whether any member light supports those controls.
    ''' </summary>
    Public Sub Groupcheck(grouprow As HueDataSet.MyGroupsTableRow)
        Dim lamp As HueDataSet.MyLightsTableRow
        Dim bHue As Boolean = False
        Dim bCT As Boolean = False
        Try
            ' If there are no lights, don't add any control devices
            If grouprow.Lights Is Nothing OrElse grouprow.Lights.count = 0 Then Exit Sub

            ' If any lights in the list are hue enabled, make the group hue enabled also
            For Each b As String In grouprow.Lights
                ' Member lights are found by bridge serial plus light id; ids with no matching
                ' light, or with no type row, are ignored.
                lamp = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(grouprow.BridgeSerial, b)
                If Not (lamp Is Nothing) AndAlso lamp.LampTypesTableRow IsNot Nothing Then
                    ' Each flag is an OR over the members: once a light sets it True it stays
                    ' True. For example, with light A (HueEnabled False, ctEnabled True) and light
                    ' B (HueEnabled True), both bHue and bCT end up True.
                    If Not bHue Then bHue = lamp.LampTypesTableRow.HueEnabled
                    If Not bCT Then bCT = lamp.LampTypesTableRow.ctEnabled
                End If
            Next
            ' Hue and saturation devices are created and deleted together, so RefHue and RefSat
            ' are either both set or both zero. CShort throws if the returned reference does not
            ' fit a Short, and the Catch below logs it.
            If bHue And grouprow.RefHue = 0 Then

                'create the adress
                grouprow.RefHue = CShort(CreateDevice(grouprow.ID, grouprow.Ref, "LanvalinHueGroup", grouprow.Name, LanvalinEnums.ApiSubTypes.LightHue, grouprow.BridgeSerial, LanvalinEnums.ApiSubTypes.Group, "", False))
                grouprow.RefSat = CShort(CreateDevice(grouprow.ID, grouprow.Ref, "LanvalinHueGroup", grouprow.Name, LanvalinEnums.ApiSubTypes.LightSat, grouprow.BridgeSerial, LanvalinEnums.ApiSubTypes.Group, "", False))
                ' AcceptChanges only commits the new references in the in-memory DataTable by
                ' marking the row unchanged.
                grouprow.AcceptChanges()
                utils.Log("Enabled Hue control for group " & grouprow.Name, LogLevel.Normal)
            ElseIf Not bHue And grouprow.RefHue <> 0 Then
                ' When no member light supports hue any more, both devices are removed from
                ' HomeSeer and their references cleared, so a later check can create them again.
                hs.DeleteDevice(grouprow.RefHue)
                grouprow.RefHue = 0
                hs.DeleteDevice(grouprow.RefSat)
                grouprow.RefSat = 0
                grouprow.AcceptChanges()
                utils.Log("Disabled Hue control for group " & grouprow.Name, LogLevel.Normal)
            End If

            ' Colour temperature follows the same rule on its own: one CT device is created when
            ' any member supports ct, and removed when none does.
            If bCT And grouprow.RefCT = 0 Then
                'create the adress
                grouprow.RefCT = CShort(CreateDevice(grouprow.ID, grouprow.Ref, "LanvalinHueGroup", grouprow.Name, LanvalinEnums.ApiSubTypes.LightCT, grouprow.BridgeSerial, LanvalinEnums.ApiSubTypes.Group, "", False))
                grouprow.AcceptChanges()
                utils.Log("Enabled Colour Temperature control for group " & grouprow.Name, LogLevel.Normal)
            ElseIf Not bCT And grouprow.RefCT <> 0 Then
                hs.DeleteDevice(grouprow.RefCT)
                grouprow.RefCT = 0
                grouprow.AcceptChanges()
                utils.Log("Disabled Colour Temperature control for group " & grouprow.Name, LogLevel.Normal)
            End If

        Catch ex As Exception
            ' Errors are logged per group, so one bad group does not stop Groupscheck from
            ' checking the rest.
            utils.Log(" Error on grouprow " & grouprow.Name & " : " & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
    End Sub


End Module
