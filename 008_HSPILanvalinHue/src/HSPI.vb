' Exposes the plug-in to HomeSeer through IPlugInAPI. Nearly every interface member passes
' straight to the shared oPlugin object, and the rest return fixed values. PluginFunction and the
' two PluginProperty members use reflection to reach this class's other public members by name, so
' scripts can call the light, group, scene and animation helpers further down. Each helper looks
' up a name in the light or group table and builds a StateSet, or calls BridgeApi.DimLights, for
' the matching bridge and ID. LifetimeReport writes per-light usage estimates to the HomeSeer log.
Imports System.Collections.Specialized
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports Scheduler
Imports Scheduler.Classes
Imports Newtonsoft.Json.Linq
Imports HSPI_LanvalinHue.LanvalinEnums
Imports HSPI_LanvalinHue.HueDataSet

Public Class HSPI
    Implements IPlugInAPI

    ''' <summary>
    ''' Backing field for ActionAdvancedMode; nothing in this class reads it except that property's
    ''' getter.
    ''' </summary>
    Private mvarActionAdvanced As Boolean

#Region "ConstFunctions"

    ''' <summary>
    ''' Looks up a public method on the runtime type by name and invokes it on this instance, which
    ''' is how scripts reach SetLightsOff, StartScene and the rest. For example, proc "StartScene"
    ''' with parms {"Evening"} calls StartScene("Evening"). An unknown name, or any exception from
    ''' the lookup or the call, is logged and Nothing is returned.
    ''' </summary>
    Public Function PluginFunction(proc As String, parms() As Object) As Object Implements IPlugInAPI.PluginFunction
        Try
            Dim thistype As Type = Me.[GetType]()
            Dim mi = thistype.GetMethod(proc)
            If mi Is Nothing Then
                utils.Log("Method " + proc + " does not exist in this plugin.", utils.LogLevel._Error)
                Return Nothing
            End If
            ' parms is passed positionally, so its count and types must match the target's
            ' parameters, optional ones included. A mismatch throws and ends up in the catch
            ' below.
            Return mi.Invoke(Me, parms)
        Catch ex As Exception
            utils.Log(" calling " + proc + ": " + ex.Message, utils.LogLevel._Error)
            utils.Log("Please check parameters with documentation?", utils.LogLevel.Warning)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' parms supplies the index arguments for an indexed property such as ActionName or
    ''' TriggerName, and Nothing for a plain one.
    ''' </summary>
    Public Function PluginPropertyGet(proc As String, parms() As Object) As Object Implements IPlugInAPI.PluginPropertyGet
        Try
            Dim thistype As Type = Me.[GetType]()
            Dim pi = thistype.GetProperty(proc)
            If pi Is Nothing Then
                utils.Log("Property " + proc + " does not exist in this plugin.", utils.LogLevel._Error)
                Return Nothing
            End If
            Return pi.GetValue(Me, parms)
        Catch ex As Exception
            utils.Log(ex.Message, utils.LogLevel._Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the getter, a failed set is logged only when verbose tracing is switched on, so bad
    ''' values can fail silently.
    ''' </summary>
    Public Sub PluginPropertySet(proc As String, Value As Object) Implements IPlugInAPI.PluginPropertySet
        Try
            Dim thistype As Type = Me.[GetType]()
            Dim pi = thistype.GetProperty(proc)
            If pi Is Nothing Then
                utils.Log("Property " + proc + " does not exist in this plugin.", utils.LogLevel._Error)
                Exit Sub
            End If
            pi.SetValue(Me, Value, Nothing)
        Catch ex As Exception
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(ex.Message, utils.LogLevel.Verbose)
        End Try
    End Sub

    Public ReadOnly Property Name() As String Implements IPlugInAPI.Name
        Get
            Return oPlugin.name
        End Get
    End Property

    Public ReadOnly Property HSCOMPort() As Boolean Implements IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

    Public Function Capabilities() As Integer Implements IPlugInAPI.Capabilities
        Return 4
    End Function

    Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
        Return oPlugin.AccessLevel()
    End Function

    ''' <summary>
    ''' Always reports OK; bridge connectivity is not consulted here.
    ''' </summary>
    Public Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements IPlugInAPI.InterfaceStatus
        Return New IPlugInAPI.strInterfaceStatus() With {
            .intStatus = IPlugInAPI.enumInterfaceStatus.OK
        }

    End Function

    Public Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Public Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
        Return ""
    End Function

    Public Function InitIO(port As String) As String Implements IPlugInAPI.InitIO
        Return oPlugin.InitIO(port)
    End Function

    Public Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks
        Return True
    End Function

    Public Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti
        oPlugin.SetIOMulti(colSend)
        Return
    End Sub

    Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
        oPlugin.ShutdownIO()
    End Sub

    ''' <summary>
    ''' Only CONFIG_CHANGE is handled; every other event type falls through with no action.
    ''' </summary>
    Public Sub HSEvent(EventType As Enums.HSEvent, parms() As Object) Implements IPlugInAPI.HSEvent
        Select Case EventType
            Case Enums.HSEvent.CONFIG_CHANGE
                Try
                    ' Events whose second parameter is not 0 are ignored. parms(3) holds the
                    ' device reference and parms(4) the change code that is compared with DAC
                    ' values.
                    If parms(1) = 0 Then
                        Dim msg As String
                        ' A reference of 0 names no device, so there is nothing to update.
                        If parms(3) = 0 Then Exit Sub
                        Dim dv As DeviceClass = hs.GetDeviceByRef(parms(3))
                        ' HomeSeer no longer returns the device, yet the reference still appears
                        ' in the light, group, bridge or sensor tables. The plug-in's own record
                        ' is therefore passed on with whatever change code arrived. Because "And"
                        ' is not short-circuiting, all four table lookups run even when dv exists.
                        If dv Is Nothing And (Mylights.CheckRefLight(parms(3)) <> 0 OrElse MyGroups.CheckRefGroup(parms(3)) > 0 OrElse MyBridgesTable.Select("ref=" & parms(3)).Count() > 0 OrElse MySensorsTable.Select("ref=" & parms(3)).Count() > 0) Then
                            ' Each parameter is logged at debug level; assigning it to the String
                            ' msg converts it implicitly.
                            For Each msg In parms
                                Log("change found for " & msg, LogLevel.Debug)
                            Next
                            UpdateConfigDevices(parms(3), parms(4))
                        ElseIf dv Is Nothing Then
                            Exit Sub
                        Else
                            ' For live devices, only those whose interface is this plug-in's are
                            ' considered, and only CHANGED or DELETED codes trigger an update.
                            If dv.Interface(Nothing) = IFACE_NAME Then
                                If parms(4) = DAC.CHANGED OrElse parms(4) = DAC.DELETED Then
                                    UpdateConfigDevices(parms(3), parms(4))
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Log(GetExceptionInfo(ex), LogLevel.Verbose)
                    Log("Error running config change:" & ex.Message, LogLevel._Error)
                    Log("Extra info: " & parms(1) & "-" & parms(2) & "-" & parms(3) & "-" & parms(4), LogLevel.Normal)
                End Try


        End Select
    End Sub

    ''' <summary>
    ''' Has no body, so VB returns the default value of PollResultInfo.
    ''' </summary>
    Public Function PollDevice(dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice

    End Function

    ''' <summary>
    ''' Returns Nothing; page requests are served through GetPagePlugin and PostBackProc instead.
    ''' </summary>
    Public Function GenPage(link As String) As String Implements IPlugInAPI.GenPage
        Return Nothing
    End Function

    Public Function PagePut(data As String) As String Implements IPlugInAPI.PagePut
        Return Nothing
    End Function

    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String Implements IPlugInAPI.GetPagePlugin
        Return oPlugin.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

    Public Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String Implements IPlugInAPI.PostBackProc
        Return oPlugin.postBackProc(pageName, data, user, userRights)
    End Function

    ''' <summary>
    ''' Stores whatever HomeSeer sets and hands it back unchanged; the value is not used elsewhere
    ''' in this class.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements IPlugInAPI.ActionAdvancedMode
        Set(value As Boolean)
            mvarActionAdvanced = value
        End Set
        Get
            Return mvarActionAdvanced
        End Get
    End Property

    Public Function ActionBuildUI(sUnique As String, ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
        Return oPlugin.ActionBuildUI(sUnique, ActInfo)
    End Function

    Public Function ActionConfigured(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Return oPlugin.ActionConfigured(ActInfo)
    End Function

    ''' <summary>
    ''' Always False, so no event action is reported as depending on a device.
    ''' </summary>
    Public Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
        Return False
    End Function

    Public Function ActionFormatUI(ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI
        Return oPlugin.ActionFormatUI(ActInfo)
    End Function

    ''' <summary>
    ''' Uses oPlugin's default indexed member to map an action number to its display name.
    ''' </summary>
    Public ReadOnly Property ActionName(ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get
            Return oPlugin(ActionNumber)
        End Get
    End Property

    Public Function ActionProcessPostUI(PostData As NameValueCollection, TrigInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI
        Return oPlugin.ActionProcessPostUI(PostData, TrigInfoIN)
    End Function

    Public Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        Return oPlugin.ActionCount()
    End Function

    ''' <summary>
    ''' The setter discards the value and the getter always returns False.
    ''' </summary>
    Public Property [Condition](TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
        Set(value As Boolean)

        End Set
        Get
            Return False
        End Get
    End Property

    Public Function HandleAction(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
        Return oPlugin.HandleAction(ActInfo)
    End Function

    ''' <summary>
    ''' Only trigger number 1 is declared usable as a condition.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            If TriggerNumber = 1 Then Return True
            Return False
        End Get
    End Property

    Public Function TriggerTrue(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        Return oPlugin.TriggerTrue(TrigInfo)
    End Function

    Public ReadOnly Property HasTriggers() As Boolean Implements IPlugInAPI.HasTriggers
        Get
            Return oPlugin.HasTriggers()
        End Get
    End Property

    Public ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            Return oPlugin.SubTriggerCount(TriggerNumber)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            Return oPlugin.SubTriggerName(TriggerNumber, SubTriggerNumber)
        End Get
    End Property

    Public Function TriggerBuildUI(sUnique As String, TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
        Return oPlugin.TriggerBuildUI(sUnique, TrigInfo)
    End Function

    Public ReadOnly Property TriggerConfigured(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
        Get
            Return oPlugin.TriggerConfigured(TrigInfo)
        End Get
    End Property

    ''' <summary>
    ''' Always False, so no trigger is reported as depending on a device.
    ''' </summary>
    Public Function TriggerReferencesDevice(TrigInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function

    Public Function TriggerFormatUI(TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Return oPlugin.TriggerFormatUI(TrigInfo)
    End Function

    Public ReadOnly Property TriggerName(TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            Return oPlugin.TriggerName(TriggerNumber)
        End Get
    End Property

    Public Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        Return oPlugin.TriggerProcessPostUI(PostData, TrigInfoIn)
    End Function

    Public ReadOnly Property TriggerCount() As Integer Implements IPlugInAPI.TriggerCount
        Get
            Return oPlugin.TriggerCount()
        End Get
    End Property

    ''' <summary>
    ''' Together with SupportsConfigDeviceAll returning False, this routes the device configuration
    ''' tab to ConfigDevice and ConfigDevicePost for the plug-in's devices.
    ''' </summary>
    Public Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice
        Return True
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements IPlugInAPI.SupportsAddDevice
        Return False
    End Function

    Public Function ConfigDevicePost(ref As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
        Return oPlugin.ConfigDevicePost(ref, data, user, userRights)
    End Function

    Public Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        Return oPlugin.ConfigDevice(ref, user, userRights, newDevice)
    End Function

    Public Function Search(SearchString As String, RegEx As Boolean) As SearchReturn() Implements IPlugInAPI.Search
        Return Nothing
    End Function

    Public Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IPlugInAPI.SpeakIn

    End Sub
#End Region


    ''' <summary>
    ''' Returns light names in table row order, which are the names the scripting helpers below
    ''' accept. Duplicates are kept and an empty table gives an empty array.
    ''' </summary>
    Public Function GetLights() As String()
        Dim lightlist As New List(Of String)
        For Each r As DataRow In MyLightsTable.Rows
            lightlist.Add(r.Item("name"))
        Next
        Return lightlist.ToArray
    End Function

    Public Function GetGroups() As String()
        Dim grouplist As New List(Of String)
        For Each r As DataRow In MyGroupsTable.Rows
            grouplist.Add(r.Item("name"))
        Next
        Return grouplist.ToArray
    End Function

    ''' <summary>
    ''' Reads the column as "Name", while the light and group lists read "name".
    ''' </summary>
    Public Function GetScenes() As String()
        Dim scenelist As New List(Of String)
        For Each r As DataRow In MyScenesTable.Rows
            scenelist.Add(r.Item("Name"))
        Next
        Return scenelist.ToArray
    End Function

    ''' <summary>
    ''' Order follows the enumeration of Animations.Keys; these keys are what StartAnimation and
    ''' StopAnimation match against.
    ''' </summary>
    Public Function GetAnimations() As String()
        Dim animationlist As New List(Of String)
        For Each r As String In Animations.Keys
            animationlist.Add(r)
        Next
        Return animationlist.ToArray
    End Function


    ''' <summary>
    ''' Has no declared return type, so it returns Object. It returns False only when the name is
    ''' not found; it still returns True if the bridge call throws, because the catch only logs.
    ''' </summary>
    Public Function SetLightsOff(ByVal Group As Boolean, ByVal Name As String)
        Dim state As New StateSet
        Dim rowid, bridgeSerial As String
        rowid = ""
        bridgeSerial = ""
        Dim light_key As HueTools.IDKey = Nothing
        Dim api As ApiSubTypes
        Try
            If Group Then
                ' Doubling single quotes escapes the name for the DataTable filter, so "Kid's
                ' Room" becomes 'Kid''s Room'. If several rows share a name, only the first is
                ' used.
                Dim littlerows As MyGroupsTableRow = MyGroupsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
                If Not littlerows Is Nothing Then
                    rowid = littlerows.ID
                    bridgeSerial = littlerows.BridgeSerial
                    api = ApiSubTypes.Group
                    ' Scans the group's member lights on the same bridge. The first member that is
                    ' reachable but off sets on to True; members with no cached state are skipped.
                    For Each light As Object In littlerows.Lights
                        Dim row As MyLightsTableRow
                        row = Mylights.GetLight(light, littlerows.BridgeSerial)
                        If Not row.state Is Nothing Then
                            If row.state.on = False And row.state.reachable Then
                                state.on = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            Else
                Dim littlerows As MyLightsTableRow = MyLightsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
                If Not littlerows Is Nothing Then
                    rowid = littlerows.ID
                    bridgeSerial = littlerows.BridgeSerial
                    api = ApiSubTypes.Light
                End If
            End If
            ' An empty row ID means neither table matched, so nothing is sent to the bridge.
            If rowid = "" Then
                Log("Scripting: Name " & Name & " not found in " & If(Group, "Groups", "Lights"), LogLevel.Normal)
                Return False
            End If
            light_key.BridgeSerial = bridgeSerial
            light_key.ID = rowid
            ' Runs after the group scan, so the request always carries on = False whatever the
            ' scan found.
            state.on = False
            BridgeApi.SetState(api, light_key, state)
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' -1 means "leave unchanged", and a Nothing argument is turned into -1 first. For example, Bri
    ''' 200 with the rest omitted sends only bri. For a group with a reachable light that is off, it
    ''' also sends on = True, so one command both lights and colours the group. Single lights never
    ''' get on set here.
    ''' </summary>
    Public Function SetLightsHueSat(ByVal Group As Boolean, ByVal Name As String, Optional ByVal Bri As Integer? = -1, Optional ByVal hue As Integer? = -1, Optional ByVal sat As Integer? = -1, Optional ByVal Transition As Integer? = -1) As Boolean
        Dim state As New StateSet
        Dim rowid, bridgeSerial As String
        rowid = ""
        bridgeSerial = ""
        Dim light_key As HueTools.IDKey = Nothing
        Dim api As ApiSubTypes

        Try
            If Bri Is Nothing Then Bri = -1
            If hue Is Nothing Then hue = -1
            If sat Is Nothing Then sat = -1
            If Transition Is Nothing Then Transition = -1

            If Group Then
                Dim littlerows As MyGroupsTableRow = MyGroupsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
                If Not littlerows Is Nothing Then
                    rowid = littlerows.ID
                    bridgeSerial = littlerows.BridgeSerial
                    api = ApiSubTypes.Group
                    For Each light As Object In littlerows.Lights
                        Dim row As MyLightsTableRow
                        row = Mylights.GetLight(light, littlerows.BridgeSerial)
                        If Not row.state Is Nothing Then
                            If row.state.on = False And row.state.reachable Then
                                state.on = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            Else
                Dim littlerows As MyLightsTableRow = MyLightsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
                If Not littlerows Is Nothing Then
                    rowid = littlerows.ID
                    bridgeSerial = littlerows.BridgeSerial
                    api = ApiSubTypes.Light
                End If
            End If

            If rowid = "" Then
                Log("Scripting: Name " & Name & " not found in " & If(Group, "Groups", "Lights"), LogLevel.Normal)
                Return False
            End If
            light_key.BridgeSerial = bridgeSerial
            light_key.ID = rowid
            ' Only the attributes that were supplied are copied into the state, so the bridge
            ' keeps its current values for the rest.
            If Bri <> -1 Then state.bri = Bri
            If hue <> -1 Then state.hue = hue
            If sat <> -1 Then state.sat = sat
            If Transition <> -1 Then state.transitiontime = Transition
            BridgeApi.SetState(api, light_key, state)
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same lookup and group power-on rule as SetLightsHueSat, with colour temperature taken from a
    ''' kelvin string. There is no Try, so an exception here, for example from Kelvin2CT, propagates
    ''' to PluginFunction, which logs it and returns Nothing instead of False.
    ''' </summary>
    Public Function SetLightsKelvin(ByVal Group As Boolean, ByVal Name As String, Optional ByVal Bri As Integer? = -1, Optional ByVal kelvin As String = "", Optional ByVal Transition As Integer? = -1) As Boolean

        Dim state As New StateSet
        Dim rowid, bridgeSerial As String
        rowid = ""
        bridgeSerial = ""
        Dim light_key As HueTools.IDKey = Nothing
        If Bri Is Nothing Then Bri = -1
        If Transition Is Nothing Then Transition = -1
        Dim api As ApiSubTypes
        If Group Then
            Dim littlerows As MyGroupsTableRow = MyGroupsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
            If Not littlerows Is Nothing Then
                rowid = littlerows.ID
                bridgeSerial = littlerows.BridgeSerial
                api = ApiSubTypes.Group
                For Each light As Object In littlerows.Lights
                    Dim row As MyLightsTableRow
                    row = Mylights.GetLight(light, littlerows.BridgeSerial)
                    If Not row.state Is Nothing Then
                        If row.state.on = False AndAlso row.state.reachable Then
                            state.on = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            Dim littlerows As MyLightsTableRow = MyLightsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
            If Not littlerows Is Nothing Then
                rowid = littlerows.ID
                bridgeSerial = littlerows.BridgeSerial
                api = ApiSubTypes.Light
            End If
        End If
        If rowid = "" Then
            Log(" Name " & Name & " not found in " & IIf(Group, "Groups", "Lights"), LogLevel.Warning)
            Return False
        End If
        light_key.BridgeSerial = bridgeSerial
        light_key.ID = rowid
        If Bri <> -1 Then state.bri = Bri
        ' An empty kelvin string leaves the colour temperature unchanged; any other value goes
        ' through ConvertColor.Kelvin2CT.
        If kelvin <> "" Then state.ct = ConvertColor.Kelvin2CT(kelvin)
        If Transition <> -1 Then state.transitiontime = Transition
        BridgeApi.SetState(api, light_key, state)
        Return True
    End Function

    ''' <summary>
    ''' Sets colour from an RGB string. There is no Try, so exceptions propagate to PluginFunction's
    ''' catch.
    ''' </summary>
    Public Function SetLightsRGB(ByVal Group As Boolean, ByVal Name As String, Optional ByVal Bri As Integer? = -1, Optional ByVal RGB As String = "", Optional ByVal Transition As Integer? = -1) As Boolean
        Dim state As New StateSet
        Dim rowid, bridgeSerial As String
        rowid = ""
        bridgeSerial = ""
        Dim light_key As HueTools.IDKey = Nothing
        If Bri Is Nothing Then Bri = -1
        If Transition Is Nothing Then Transition = -1
        Dim api As ApiSubTypes
        Dim color As ConvertColor
        If Group Then
            Dim littlerows As MyGroupsTableRow = MyGroupsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
            If Not littlerows Is Nothing Then
                rowid = littlerows.ID
                bridgeSerial = littlerows.BridgeSerial
                api = ApiSubTypes.Group
                For Each light As Object In littlerows.Lights
                    Dim row As MyLightsTableRow
                    row = Mylights.GetLight(light, littlerows.BridgeSerial)
                    If Not row.state Is Nothing Then
                        If row.state.on = False And row.state.reachable Then
                            state.on = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            Dim littlerows As MyLightsTableRow = MyLightsTable.Select("Name='" & Replace(Name, "'", "''") & "'").FirstOrDefault()
            If Not littlerows Is Nothing Then
                rowid = littlerows.ID
                bridgeSerial = littlerows.BridgeSerial
                api = ApiSubTypes.Light
            End If
        End If
        If rowid = "" Then
            Log("Name " & Name & " not found in " & If(Group, "Groups", "Lights"), LogLevel.Warning)
            Return False
        End If
        light_key.BridgeSerial = bridgeSerial
        light_key.ID = rowid
        ' The converter is built even when RGB is empty; its xy and Bri are only used when RGB is
        ' non-empty.
        color = New ConvertColor(RGB, "C")
        ' An explicit Bri takes priority. When Bri is omitted but RGB is given, brightness comes
        ' from the converted colour instead, so colour and brightness are set together.
        If Bri <> -1 Then state.bri = Bri
        If RGB <> "" Then
            state.xy = color.xy
            If Bri = -1 Then state.bri = color.Bri
        End If
        If Transition <> -1 Then state.transitiontime = Transition
        BridgeApi.SetState(api, light_key, state)
        Return True
    End Function

    ''' <summary>
    ''' Steps the light or group up by one increment through BridgeApi.DimLights; the three flags
    ''' choose which of brightness, hue and saturation change. Unlike the Set helpers, it neither
    ''' powers on group members nor returns False on a bridge error; exceptions are logged and True
    ''' is returned.
    ''' </summary>
    Public Function IncreaseLights(ByVal Group As Boolean, ByVal name As String, ByVal incBri As Boolean, ByVal incHue As Boolean, ByVal incSat As Boolean)
        Dim api As ApiSubTypes
        Dim rowid As String = ""
        Dim bridgeSerial As String = ""
        Dim light_key As HueTools.IDKey = Nothing
        Try
            If Group Then
                Dim littlerows As MyGroupsTableRow = MyGroupsTable.Select("Name='" & Replace(name, "'", "''") & "'").FirstOrDefault()
                If Not littlerows Is Nothing Then
                    rowid = littlerows.ID
                    bridgeSerial = littlerows.BridgeSerial
                    api = ApiSubTypes.Group
                End If


            Else
                Dim littlerows As MyLightsTableRow = MyLightsTable.Select("Name='" & Replace(name, "'", "''") & "'").FirstOrDefault()
                If Not littlerows Is Nothing Then
                    rowid = littlerows.ID
                    bridgeSerial = littlerows.BridgeSerial
                    api = ApiSubTypes.Light
                End If
            End If

            If rowid = "" Then
                Log("Name " & name & " not found in " & If(Group, "Groups", "Lights"), LogLevel.Warning)
                Return False
            End If
            light_key.BridgeSerial = bridgeSerial
            light_key.ID = rowid
            ' The True argument selects the upward direction; the other fixed arguments are the
            ' same ones DecreaseLights passes.
            BridgeApi.DimLights(api, light_key, incBri, incHue, incSat, False, True, 0)
        Catch ex As Exception
            Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Log(ex.Message, LogLevel.Normal)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Mirror of IncreaseLights with the direction argument False. It has no Try, so a failure in
    ''' the lookup or DimLights propagates to PluginFunction.
    ''' </summary>
    Public Function DecreaseLights(ByVal Group As Boolean, ByVal name As String, ByVal decBri As Boolean, ByVal decHue As Boolean, ByVal decSat As Boolean)
        Dim rowid As String = ""
        Dim bridgeSerial As String = ""
        Dim light_key As HueTools.IDKey = Nothing
        Dim api As ApiSubTypes
        If Group Then
            Dim littlerows As MyGroupsTableRow = MyGroupsTable.Select("Name='" & Replace(name, "'", "''") & "'").FirstOrDefault()
            If Not littlerows Is Nothing Then
                rowid = littlerows.ID
                bridgeSerial = littlerows.BridgeSerial
                api = ApiSubTypes.Group
            End If
        Else
            Dim littlerows As MyLightsTableRow = MyLightsTable.Select("Name='" & Replace(name, "'", "''") & "'").FirstOrDefault()
            If Not littlerows Is Nothing Then
                rowid = littlerows.ID
                bridgeSerial = littlerows.BridgeSerial
                api = ApiSubTypes.Light
            End If
        End If

        If rowid = "" Then
            Log("Scripting: Name " & name & " not found in " & If(Group, "Groups", "Lights"), LogLevel.Warning)
            Return False
        End If
        light_key.BridgeSerial = bridgeSerial
        light_key.ID = rowid
        BridgeApi.DimLights(api, light_key, decBri, decHue, decSat, False, False, 0)
        Return True
    End Function

    ''' <summary>
    ''' RowtoScene returns Nothing for an unknown name, which is reported as False; otherwise the
    ''' scene runs with argument 0 and True is returned.
    ''' </summary>
    Public Function StartScene(ByVal Name As String) As Boolean
        Dim myscene As Scene = MyScenes.RowtoScene(Name)
        If myscene Is Nothing Then
            Log("Scripting: Scene " & Name & " not found. Please check spelling?", LogLevel.Warning)
            Return False
        Else
            myscene.Execute(0)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Matches the animation key case-insensitively. It refuses to start an animation that is
    ''' already running. Stretch animations need EndTime, which sets their baseline timing before
    ''' ExecuteAnimation runs.
    ''' </summary>
    Public Function StartAnimation(ByVal Name As String, Optional ByVal EndTime As String = "") As Boolean
        For Each k As String In Animations.Keys
            If k.ToUpper = Name.ToUpper Then
                If Animations(k).Running Then
                    Log("Scripting: Animation " & Name & " is already running, skipping", LogLevel.Warning)
                    Return False
                End If
                If Animations(k).Stretch And EndTime = "" Then
                    Log("Scripting: Animation " & Name & " needs an endtime to be set. Animation not started", LogLevel.Warning)
                    Return False
                End If
                If Animations(k).Stretch Then SetAnimationBaseLineTime(Name, EndTime)
                ExecuteAnimation(Animations(k))
                Return True
            End If

        Next
        Log("Scripting: Animation " & Name & " not found. Please check spelling?", LogLevel.Warning)
        Return False
    End Function

    ''' <summary>
    ''' "All" in any letter case stops every animation through StopAnimations(True). A named
    ''' animation only gets its StopRun flag set, and True is returned for any matching name,
    ''' running or not.
    ''' </summary>
    Public Function StopAnimation(Optional ByVal name As String = "All") As Boolean
        If name.ToUpper <> "ALL" Then
            For Each k As String In Animations.Keys
                If k.ToUpper = name.ToUpper Then
                    If Animations(k).Running Then
                        Animations(k).StopRun = True
                    End If
                    Return True
                End If
            Next
        Else
            StopAnimations(True)
            Return True
        End If
        Log("Scripting: Animation " & name & " not found. Please check spelling?", LogLevel.Warning)
        Return False
    End Function

    ''' <summary>
    ''' Writes one log line per light with its purchase date, usage hours and a projected end date,
    ''' framed by a banner line.
    ''' </summary>
    Public Function LifetimeReport() As Boolean
        Dim _device As DeviceClass = Nothing
        Dim days As Integer
        Dim mypercent, remainingdays As Double
        Dim endtime As DateTime
        Dim msg As String
        Dim name As MyLightsTableRow

        Dim width As Integer = 90
        Dim maxlen As Integer = 0
        Dim txt As String = " lifetime report "
        ' In VB, "/" gives a Double: 17 / 2 + 90 / 2 = 53.5, which is converted to 54. The banner
        ' therefore gets 37 "=" on the left and, after PadRight to 90, 36 on the right.
        txt = txt.PadLeft(txt.Length / 2 + width / 2, "=")
        txt = txt.PadRight(width, "=")
        ' Column width is the longest light name plus one. This runs before the Try, so an empty
        ' light table makes Max throw and the exception reaches the caller.
        maxlen = MyLightsTable.AsEnumerable.Select(Function(r) r.Field(Of String)("name").Length).Max + 1
        Dim printformat As String = "{0,-" & maxlen & "} type:{1,-8} purchased:{2,-11} hours:{3,8} Expected end:{4,-8}"
        hs.WriteLogEx("LanvalinHue Report", txt, "#660099")
        Try
            Dim filter As String = Nothing
            ' When LimitLuminairs is set, only lights with no LuminaireUniqueID are listed; a
            ' Nothing filter selects every row.
            If LimitLuminairs Then filter = "LuminaireUniqueID is NULL"
            For Each name In MyLightsTable.Select(filter)
                msg = ""
                ' Days since purchase, or 0 when the light has no usage row.
                days = If(Not name.UsageTableRow Is Nothing, DateDiff(DateInterval.Day, name.UsageTableRow.PurchaseDate, Now), 0)
                ' Projects remaining life from average daily use. For example, 500 hours over 100
                ' days gives 5 hours per day; with a MaxUsage of 15000 that leaves 2900 days. If
                ' usage is positive but days is 0, the divisions give infinity, AddDays throws,
                ' and the catch ends the report without its closing banner.
                If GetUsage(name.UsageTableRow, False) > 0 Then
                    mypercent = GetUsage(name.UsageTableRow, False) / days
                    remainingdays = (name.LampTypesTableRow.MaxUsage - GetUsage(name.UsageTableRow, False)) / mypercent
                    endtime = (Date.Now).Date.AddDays(Math.Round(remainingdays))
                Else
                    ' Lights with no recorded usage get a fixed end date 2500 days from today.
                    endtime = (Date.Now).Date.AddDays(2500)
                End If
                ' Usage is converted with CInt before formatting, so the "####0.0" pattern always
                ' prints ".0". A light without a usage row shows 0 as its purchase date.
                msg = String.Format(printformat, name.Name.PadRight(maxlen, "."), name.Modelid.PadLeft(8, "."), If(Not name.UsageTableRow Is Nothing, name.UsageTableRow.PurchaseDate.ToString("d").PadLeft(10, "."), 0), CInt(GetUsage(name.UsageTableRow, False)).ToString("####0.0").PadLeft(8, "."), endtime.ToString("d").PadLeft(10, "."))

                hs.WriteLogEx("LanvalinHue Report", msg, "#660099")

            Next
            Threading.Thread.Sleep(10)
            ' Repeats the opening banner to close the report.
            hs.WriteLogEx("LanvalinHue Report", txt, "#660099")
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try


        Return True
    End Function

End Class
