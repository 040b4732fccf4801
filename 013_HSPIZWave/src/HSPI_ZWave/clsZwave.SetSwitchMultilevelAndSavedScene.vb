' Drives dimmer and saved-scene output for Z-Wave nodes. Two overloads of
' Set_SwitchMultilevel_Real clamp a requested level and split the target nodes into two kinds.
' Nodes without a multilevel class version above 1 get a plain three-byte set frame. The rest get
' a four-byte frame that carries each node's dimming duration. Every batch goes through
' Send_To_Collection, and the batch results fold into one integer in which a negative value means
' failure. Execute_ZWave_Saved_Scene sorts a saved scene's devices into scene-capable nodes, other
' switching nodes and thermostats, drives each group through the matching set calls, and returns
' False when the scene cannot be resolved or the summed switching results are negative.
Imports Scheduler
Imports System.Net.Mail
Imports System.Web.UI
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports System.Threading.Thread
Imports HSPI_ZWave.clsZWSceneData
Imports Zensys.ZWave
Imports HSPI_ZWave.ZWave_Utils
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.VisualBasic.CompilerServices
Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Sends one level to a list of execution entries and returns a combined Send_To_Collection
    ''' result. That is the plain batch's result if it is negative, else the duration batches'
    ''' result if that is negative, else the sum of both. Entries are batched so that all nodes
    ''' sharing one dimming duration receive a single frame.
    ''' </summary>
    Friend Function Set_SwitchMultilevel_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal Priority As Boolean) As Integer
        Dim Data() As Byte
        Dim Level As Byte
        ' Level clamp: values below 1 become 0, values 1 to 98 and exactly 255 pass unchanged, and
        ' everything else becomes 99. For example, -5 gives 0, 50 gives 50, 150 gives 99, 255
        ' stays 255 and 300 gives 99.
        If SetValue < 1 Then
            Level = 0
        Else
            If SetValue < 99 Or SetValue = 255 Then
                Level = Convert.ToByte(SetValue)
            Else
                Level = 99
            End If
        End If
        ' PlainList gets entries with no device data or without a suitable multilevel class
        ' version. DurationList gets the rest. Durations keeps each distinct DimmingDuration once,
        ' in first-seen order.
        Dim PlainList As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim DurationList As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim Durations As New List(Of Byte)
        Dim PlainResult, DurationResult, GroupResult As Integer
        Dim Item As ZW_ConstantsEnums.ZWExecSet
        For Each Item In NodeList
            If Item.zd IsNot Nothing AndAlso Item.zd.ZWData IsNot Nothing Then
                ' Only class versions 2 through 254 take the duration path, so version 1 and
                ' version 255 are treated as plain.
                If Item.zd.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL AndAlso Item.zd.ZWData.CommandClass_Version > 1 AndAlso Item.zd.ZWData.CommandClass_Version < 255 Then
                    ' With entries whose durations are 5, 0 and 5, Durations ends as [5, 0], which
                    ' later yields two groups and two sends.
                    If Not Durations.Contains(Item.zd.ZWData.DimmingDuration) Then Durations.Add(Item.zd.ZWData.DimmingDuration)
                    DurationList.Add(Item)
                Else
                    PlainList.Add(Item)
                End If
            Else
                PlainList.Add(Item)
            End If
        Next
        PlainResult = 0
        DurationResult = 0
        GroupResult = 0
        ' The plain frame has three bytes: 38, 1 and the clamped level. It is skipped entirely
        ' when no entry is plain, which leaves PlainResult at 0.
        If PlainList.Count > 0 Then
            ReDim Data(2)
            Data(0) = 38
            Data(1) = 1
            Data(2) = Level
            PlainResult = Send_To_Collection(PlainList, Data, Priority, False)
        End If
        Dim Groups() As List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim Duration As Byte
        ' When every duration entry shares one duration, a single four-byte frame, with that
        ' duration as the last byte, goes to the whole DurationList.
        If DurationList.Count > 0 AndAlso Durations.Count = 1 Then
            ReDim Data(3)
            Data(0) = 38
            Data(1) = 1
            Data(2) = Level
            Data(3) = Durations(0)
            DurationResult = Send_To_Collection(DurationList, Data, Priority, False)
        ElseIf DurationList.Count > 0 Then
            ' Several distinct durations: one sub-list is built per duration, index-aligned with
            ' Durations, so Groups(i) holds the entries whose DimmingDuration equals Durations(i).
            ReDim Groups(Durations.Count - 1)
            Dim Member As ZW_ConstantsEnums.ZWExecSet
            For idx As Integer = 0 To Durations.Count - 1
                Duration = Durations(idx)
                Groups(idx) = New List(Of ZW_ConstantsEnums.ZWExecSet)
                For Each Member In DurationList
                    ' An exception while reading a member's duration only leaves that member out
                    ' of the group, so it is then sent in no frame at all.
                    Try
                        If Member.zd.ZWData.DimmingDuration = Duration Then Groups(idx).Add(Member)
                    Catch ex As Exception
                    End Try
                Next
            Next
            ' Each non-empty group gets its own four-byte frame ending in that group's duration.
            ' With group results 3, -1, 2 and -4, the running DurationResult goes 3, -1, -1, -4.
            For idx As Integer = 0 To Durations.Count - 1
                Duration = Durations(idx)
                If Groups(idx) IsNot Nothing AndAlso Groups(idx).Count > 0 Then
                    ReDim Data(3)
                    Data(0) = 38
                    Data(1) = 1
                    Data(2) = Level
                    Data(3) = Duration
                    GroupResult = Send_To_Collection(Groups(idx), Data, Priority, False)
                    ' A negative group result replaces the running total. Non-negative results add
                    ' to it while it is not negative.
                    If GroupResult < 0 Then
                        DurationResult = GroupResult
                    ElseIf DurationResult >= 0 Then
                        DurationResult = DurationResult + GroupResult
                    End If
                End If
            Next
        End If
        ' A plain-batch failure takes precedence over a duration failure. With no failure, for
        ' example PlainResult 2 and DurationResult 3, the caller gets 5.
        If PlainResult < 0 Then
            Return PlainResult
        ElseIf DurationResult < 0 Then
            Return DurationResult
        Else
            Return PlainResult + DurationResult
        End If
    End Function

    ''' <summary>
    ''' Uses the same batching and result rules as the ZWExecSet overload, but over ScenePair
    ''' entries. It adds null and empty guards and records the clamped level on each entry before
    ''' sending.
    ''' </summary>
    Friend Function Set_SwitchMultilevel_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ZW_ConstantsEnums.ScenePair), ByVal Priority As Boolean) As Integer
        Dim Data() As Byte
        Dim Level As Byte
        Dim LevelValue As Double
        Dim PlainList, DurationList As List(Of ZW_ConstantsEnums.ScenePair)
        Dim Durations As List(Of Byte)
        Dim PlainResult, DurationResult, GroupResult As Integer
        Dim Item As ZW_ConstantsEnums.ScenePair
        Dim Groups() As List(Of ZW_ConstantsEnums.ScenePair)
        Dim Duration As Byte
        ' A missing list reports -1, which callers testing for negatives treat as failure; an
        ' empty list reports 0 and sends nothing.
        If NodeList Is Nothing Then
            Return -1
        ElseIf NodeList.Count < 1 Then
            Return 0
        Else
            LevelValue = 0
            ' LevelValue mirrors Level as a Double, so the same clamped value (0, 1 to 98, 255 or
            ' 99) can be stored on each pair.
            If SetValue < 1 Then
                Level = 0
                LevelValue = 0
            Else
                If SetValue < 99 Or SetValue = 255 Then
                    Level = Convert.ToByte(SetValue)
                    LevelValue = SetValue
                Else
                    Level = 99
                    LevelValue = 99
                End If
            End If
            PlainList = New List(Of ZW_ConstantsEnums.ScenePair)
            DurationList = New List(Of ZW_ConstantsEnums.ScenePair)
            Durations = New List(Of Byte)
            For Each Item In NodeList
                ' Every entry gets SetValueIfSuccess set to the clamped level, whichever batch it
                ' joins.
                Item.SetValueIfSuccess = LevelValue
                If Item.zd IsNot Nothing AndAlso Item.zd.ZWData IsNot Nothing Then
                    ' Unlike the other overload, there is no upper version bound here, so version
                    ' 255 also takes the duration path.
                    If Item.zd.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL AndAlso Item.zd.ZWData.CommandClass_Version > 1 Then
                        If Not Durations.Contains(Item.zd.ZWData.DimmingDuration) Then Durations.Add(Item.zd.ZWData.DimmingDuration)
                        DurationList.Add(Item)
                    Else
                        PlainList.Add(Item)
                    End If
                Else
                    PlainList.Add(Item)
                End If
            Next
            PlainResult = 0
            DurationResult = 0
            GroupResult = 0
            ' The plain frame is the same three bytes as in the other overload, but
            ' Send_To_Collection is called here without the fourth argument of False.
            If PlainList.Count > 0 Then
                ReDim Data(2)
                Data(0) = 38
                Data(1) = 1
                Data(2) = Level
                PlainResult = Send_To_Collection(PlainList, Data, Priority)
            End If
            If DurationList.Count > 0 AndAlso Durations.Count = 1 Then
                ReDim Data(3)
                Data(0) = 38
                Data(1) = 1
                Data(2) = Level
                Data(3) = Durations(0)
                DurationResult = Send_To_Collection(DurationList, Data, Priority)
            ElseIf DurationList.Count > 0 Then
                ReDim Groups(Durations.Count - 1)
                Dim Member As ZW_ConstantsEnums.ScenePair
                For idx As Integer = 0 To Durations.Count - 1
                    Duration = Durations(idx)
                    Groups(idx) = New List(Of ZW_ConstantsEnums.ScenePair)
                    For Each Member In DurationList
                        Try
                            If Member.zd.ZWData.DimmingDuration = Duration Then Groups(idx).Add(Member)
                        Catch ex As Exception
                        End Try
                    Next
                Next
                For idx As Integer = 0 To Durations.Count - 1
                    Duration = Durations(idx)
                    If Groups(idx) IsNot Nothing AndAlso Groups(idx).Count > 0 Then
                        ReDim Data(3)
                        Data(0) = 38
                        Data(1) = 1
                        Data(2) = Level
                        Data(3) = Duration
                        ' Group results merge as in the other overload: a negative replaces the
                        ' total, and later non-negative results leave a negative total unchanged.
                        GroupResult = Send_To_Collection(Groups(idx), Data, Priority)
                        If GroupResult < 0 Then
                            DurationResult = GroupResult
                        ElseIf DurationResult >= 0 Then
                            DurationResult = DurationResult + GroupResult
                        End If
                    End If
                Next
            End If
            ' Returns the first failure found, plain before duration, or otherwise the sum of both
            ' results.
            If PlainResult < 0 Then
                Return PlainResult
            ElseIf DurationResult < 0 Then
                Return DurationResult
            Else
                Return PlainResult + DurationResult
            End If
        End If
    End Function

    ''' <summary>
    ''' Plays or reverses a saved scene across its devices. It returns True unless the scene cannot
    ''' be resolved or the summed switching results are negative. OKToLogLocal governs the scene log
    ''' lines, while thermostat log lines use each device's own logging flag.
    ''' </summary>
    Friend Function Execute_ZWave_Saved_Scene(ByRef Scene As clsZWScene, ByVal Activate As Boolean, ByRef SEND_OPTIONS As Long, Optional ByVal No_Queue As Boolean = False, Optional ByVal OKToLogLocal As Boolean = True) As Boolean
        ' A missing scene, a missing data array or an empty array returns False before anything is
        ' sent.
        If Scene Is Nothing Then
            Return False
        ElseIf Scene.AllSceneData_Array Is Nothing Then
            Return False
        ElseIf Scene.AllSceneData_Array.Length < 1 Then
            Return False
        Else
            Dim SceneData As clsZWSceneData = Nothing
            Dim Device As clsZWaveDevice = Nothing
            Dim NodeListStr As String = ""
            Dim ThermostatData As New List(Of clsZWSceneData)
            Dim SceneNodes As New List(Of ZW_ConstantsEnums.ScenePair)
            Dim SceneBinary As New List(Of ZW_ConstantsEnums.ScenePair)
            Dim SceneMultilevel As New List(Of ZW_ConstantsEnums.ScenePair)
            Dim NonSceneNodes As New List(Of ZW_ConstantsEnums.ScenePair)
            Dim NonSceneBinary As New List(Of ZW_ConstantsEnums.ScenePair)
            Dim NonSceneMultilevel As New List(Of ZW_ConstantsEnums.ScenePair)
            Dim Pair As ZW_ConstantsEnums.ScenePair
            Dim Result As Integer = 0
            Dim SceneID As Integer
            ' The scene ID must lie between 1 and 255. AspireScene wins when it is in range, so
            ' AspireScene 12 with HomeScene 40 uses 12, while 0 with 40 uses 40. If neither fits,
            ' a warning is logged and nothing is sent.
            If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then
                SceneID = Scene.AspireScene
            ElseIf Scene.HomeScene > 0 And Scene.HomeScene < 256 Then
                SceneID = Scene.HomeScene
            Else
                Util.LogWarning("Could not execute saved scene " & Scene.SceneName & ", Could not resolve Aspire or Home Scene ID Number.", Nothing, "")
                Return False
            End If
            ' Each scene entry lands in at most one bucket: scene-capable nodes, thermostat
            ' entries or other nodes. Null entries are skipped, as are entries whose device lookup
            ' fails or throws and devices matched by either radiator check.
            For idx As Integer = 0 To Scene.AllSceneData_Array.Length - 1
                SceneData = Scene.AllSceneData_Array(idx)
                If SceneData Is Nothing Then
                    Continue For
                End If
                Device = Nothing
                Try
                    Device = Globals.DM.Device_Get(SceneData.dvRef)
                Catch ex As Exception
                    Device = Nothing
                End Try
                If Device Is Nothing Then
                    Continue For
                End If
                If IsDanfossRadiator(Device) Then
                    Continue For
                End If
                If IsEUROtronicsStellaRadiator(Device) Then
                    Continue For
                End If
                ' Devices whose root reports the scene actuator configuration class receive the
                ' scene as a whole. Their node IDs are joined into a comma list such as "5,7,12"
                ' for one activation call.
                If Device.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then
                    If String.IsNullOrEmpty(NodeListStr) Then
                        NodeListStr = Device.Node_ID.ToString()
                    Else
                        NodeListStr = NodeListStr & "," & Device.Node_ID.ToString()
                    End If
                    ' Each pair carries the saved level, the node ID, the class instance when
                    ' device data exists, and the device itself for later sends.
                    Pair = New ZW_ConstantsEnums.ScenePair
                    Pair.Level = SceneData.Level
                    Pair.Node = Device.Node_ID
                    If Device.ZWData IsNot Nothing Then Pair.Instance = Device.ZWData.CommandClass_Instance
                    Pair.zd = Device
                    Try
                        SceneNodes.Add(Pair)
                    Catch ex As Exception
                    End Try
                    ' Binary takes precedence, so a root reporting both binary and multilevel
                    ' classes lands only in SceneBinary. A root reporting neither class lands in
                    ' no sub-list, which later forces the Basic path.
                    If Device.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY) Then
                        Try
                            SceneBinary.Add(Pair)
                        Catch ex As Exception
                        End Try
                    ElseIf Device.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
                        Try
                            SceneMultilevel.Add(Pair)
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    ' Entries whose own device data is a thermostat mode, fan mode or setpoint
                    ' class are kept aside for activation only. They are never switched off on
                    ' deactivation.
                    If Device.ZWData IsNot Nothing AndAlso (Device.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE Or Device.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE Or Device.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT) Then
                        ThermostatData.Add(SceneData)
                    Else
                        ' Other devices get the same pair fields and the same
                        ' binary-before-multilevel sorting as the scene-capable ones.
                        Pair = New ZW_ConstantsEnums.ScenePair
                        Pair.Level = SceneData.Level
                        Pair.Node = Device.Node_ID
                        If Device.ZWData IsNot Nothing Then Pair.Instance = Device.ZWData.CommandClass_Instance
                        Pair.zd = Device
                        Try
                            NonSceneNodes.Add(Pair)
                        Catch ex As Exception
                        End Try
                        If Device.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY) Then
                            Try
                                NonSceneBinary.Add(Pair)
                            Catch ex As Exception
                            End Try
                        ElseIf Device.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
                            Try
                                NonSceneMultilevel.Add(Pair)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Next
            If SceneNodes.Count > 0 Then
                If Activate Then
                    ' The logged level is that of the last scene pair only. Set_Scene_Activate
                    ' receives the comma list, scene ID, ramp rate and No_Queue in a single call
                    ' for all scene nodes.
                    Util.LogInfoOK("Activating SAVED scene " & SceneID.ToString() & " on nodes " & NodeListStr & " to Level " & SceneNodes(SceneNodes.Count - 1).Level.ToString() & " at Ramp Rate " & Scene.RampRate.ToString(), OKToLogLocal, Nothing, "")
                    Result = Result + Set_Scene_Activate(NodeListStr, SceneID, Scene.RampRate, No_Queue)
                Else
                    Util.LogInfoOK("DE-Activating SAVED scene " & SceneID.ToString() & " on nodes " & NodeListStr, OKToLogLocal, Nothing, "")
                    ' Deactivation turns scene nodes off. When every scene node is binary or
                    ' multilevel, each type gets its own off command. If even one node is neither,
                    ' all scene nodes instead get a single Basic set to 0.
                    If SceneNodes.Count = SceneBinary.Count + SceneMultilevel.Count Then
                        Result = Result + Set_SwitchBinary_Real(0, SceneBinary, No_Queue)
                        Result = Result + Set_SwitchMultilevel_Real(0, SceneMultilevel, No_Queue)
                    Else
                        Result = Result + Set_Basic_Real(CByte(0), SceneNodes, No_Queue)
                    End If
                End If
            End If
            If NonSceneNodes IsNot Nothing Then
                If NonSceneNodes.Count > 0 Then
                    ' The same all-typed test decides the path for non-scene nodes. For example,
                    ' three nodes where one reports neither switch class fail the test, so all
                    ' three go through Set_Basic_Real.
                    If NonSceneNodes.Count = NonSceneBinary.Count + NonSceneMultilevel.Count Then
                        If Activate Then
                            ' Each non-scene node is sent its own saved level, one node at a time.
                            ' An exception for one node is swallowed and the loop moves on to the
                            ' next.
                            For Each Pair In NonSceneNodes
                                Try
                                    Util.LogInfoOK("Activating SAVED scene " & SceneID.ToString() & " on non-Scene device node " & Pair.Node.ToString() & " to Level " & Pair.Level.ToString(), OKToLogLocal, Nothing, "")
                                    Dim SingleList As New List(Of ZW_ConstantsEnums.ScenePair)
                                    SingleList.Add(Pair)
                                    ' The class check runs against the pair's own device, so
                                    ' multilevel nodes get their level through the multilevel
                                    ' overload and the rest through the binary setter.
                                    If Pair.zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
                                        Result = Result + Set_SwitchMultilevel_Real(Pair.Level, SingleList, No_Queue)
                                    Else
                                        Result = Result + Set_SwitchBinary_Real(Pair.Level, SingleList, No_Queue)
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            ' Off for typed non-scene nodes goes out as one binary batch and one
                            ' multilevel batch, both at level 0.
                            Util.LogInfoOK("DE-Activating SAVED scene (non-Scene devices) " & SceneID.ToString() & " on nodes " & NodeListStr, OKToLogLocal, Nothing, "")
                            Result = Result + Set_SwitchBinary_Real(0, NonSceneBinary, No_Queue)
                            Result = Result + Set_SwitchMultilevel_Real(0, NonSceneMultilevel, No_Queue)
                        End If
                    Else
                        If Activate Then
                            For Each Pair In NonSceneNodes
                                Try
                                    Util.LogInfoOK("Activating SAVED scene " & SceneID.ToString() & " on non-Scene device node " & Pair.Node.ToString() & " to Level " & Pair.Level.ToString(), OKToLogLocal, Nothing, "")
                                    Dim SingleList As New List(Of ZW_ConstantsEnums.ScenePair)
                                    SingleList.Add(Pair)
                                    ' A level that CByte cannot convert raises an exception here.
                                    ' The Catch swallows it, so that node is skipped without any
                                    ' log line.
                                    Result = Result + Set_Basic_Real(CByte(Pair.Level), SingleList, No_Queue)
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            Util.LogInfoOK("DE-Activating SAVED scene " & SceneID.ToString(), OKToLogLocal, Nothing, "")
                            ' Deactivation sends Basic 0 to every non-scene node in one batch.
                            Result = Result + Set_Basic_Real(CByte(0), NonSceneNodes, No_Queue)
                        End If
                    End If
                End If
            End If
            ' Thermostats are set only when activating. Their outcomes are logged but never added
            ' to Result, so a thermostat failure cannot make this method return False.
            If Activate Then
                If ThermostatData IsNot Nothing Then
                    If ThermostatData.Count > 0 Then
                        For Each SceneData In ThermostatData
                            If SceneData Is Nothing Then
                                Continue For
                            End If
                            If SceneData.ThermScene Is Nothing Then
                                Continue For
                            End If
                            ' Entries without thermostat settings, or with an invalid thermostat
                            ' node ID, are skipped before any device lookup.
                            If ZWave_Utils.InvalidNode(SceneData.ThermScene.ZWNodeID) Then
                                Continue For
                            End If
                            Dim ThermDevice As clsZWaveDevice = Nothing
                            Try
                                ThermDevice = Globals.DM.Device_Get(SceneData.dvRef)
                            Catch ex As Exception
                                ThermDevice = Nothing
                            End Try
                            If ThermDevice Is Nothing Then
                                Continue For
                            End If
                            If ThermDevice.ZWData Is Nothing Then
                                Continue For
                            End If
                            Dim ModeDevice As clsZWaveDevice
                            ' The class of the entry's own device picks which single setting is
                            ' applied. Any other class falls through with nothing sent.
                            Select Case ThermDevice.ZWData.CommandClass
                                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE
                                    ' CheckPairs runs on the thermostat device before each of the
                                    ' three kinds of setting is sent.
                                    CheckPairs(ThermDevice)
                                    ' The stored mode is sent only when it is a defined
                                    ' ZW_Therm_Modes value. The command targets the device found
                                    ' from the thermostat scene's own dvRef, and a failed lookup
                                    ' sends nothing.
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Modes), SceneData.ThermScene.ThermMode) Then
                                        Util.LogInfoOK("Scene activation is setting the thermostat mode to " & SceneData.ThermScene.ThermMode.ToString() & " on " & Util.DeviceName(ThermDevice), Util.OKToLog(ThermDevice), Nothing, "")
                                        ModeDevice = Nothing
                                        Try
                                            ModeDevice = Globals.DM.Device_Get(SceneData.ThermScene.dvRef)
                                        Catch ex As Exception
                                            ModeDevice = Nothing
                                        End Try
                                        If ModeDevice IsNot Nothing Then
                                            If Not ThermDevice.API(Nothing).App.THERMOSTAT_THERMOSTAT_MODE_SET(CType(CByte(SceneData.ThermScene.ThermMode), ZW_ConstantsEnums.ZW_Thermostat_Mode_Type), ModeDevice, No_Queue, True) Then
                                                Util.LogWarningOK("Scene activation failed to set the thermostat mode for " & Util.DeviceName(ModeDevice), Util.OKToLog(ThermDevice), Nothing, "")
                                            End If
                                        End If
                                    End If
                                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                                    Dim Scale As Byte = 0
                                    CheckPairs(ThermDevice)
                                    ' The scale byte is 1 when the global temperature scale is
                                    ' Fahrenheit and 0 otherwise. The setpoint value is sent
                                    ' without a range check or any device lookup of its own.
                                    If Globals.gGlobalTempScaleF Then Scale = 1
                                    Util.LogInfoOK("Scene activation is setting the thermostat setpoint to " & SceneData.ThermScene.ThermSetpoint.ToString() & " on " & Util.DeviceName(ThermDevice), Util.OKToLog(ThermDevice), Nothing, "")
                                    If Not ThermDevice.API(Nothing).App.THERMOSTAT_THERMOSTAT_SETPOINT_SET(SceneData.ThermScene.ThermSetpoint, Scale, ThermDevice, No_Queue, True) Then
                                        Util.LogWarningOK("Failed to set thermostat setpoint for " & Util.DeviceName(ThermDevice) & " to value " & SceneData.ThermScene.ThermSetpoint, Util.OKToLog(ThermDevice), Nothing, "")
                                    End If
                                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                                    CheckPairs(ThermDevice)
                                    ' Fan mode follows the mode pattern: it is validated against
                                    ' ZW_Therm_Fan_Modes, sent to the device found from the
                                    ' thermostat scene's dvRef, and a failure is only logged.
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Therm_Fan_Modes), SceneData.ThermScene.ThermFanMode) Then
                                        Util.LogInfoOK("Scene activation is setting the thermostat fan mode to " & SceneData.ThermScene.ThermFanMode.ToString() & " on " & Util.DeviceName(ThermDevice), Util.OKToLog(ThermDevice), Nothing, "")
                                        Dim FanDevice As clsZWaveDevice = Nothing
                                        Try
                                            FanDevice = Globals.DM.Device_Get(SceneData.ThermScene.dvRef)
                                        Catch ex As Exception
                                            FanDevice = Nothing
                                        End Try
                                        If FanDevice IsNot Nothing Then
                                            If Not ThermDevice.API(Nothing).App.THERMOSTAT_THERMOSTAT_FAN_MODE_SET(CType(Convert.ToByte(SceneData.ThermScene.ThermFanMode), ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type), FanDevice, No_Queue, True) Then
                                                Util.LogWarningOK("Failed to set thermostat fan mode for " & Util.DeviceName(FanDevice) & " to mode " & SceneData.ThermScene.ThermFanMode.ToString(), Util.OKToLog(ThermDevice), Nothing, "")
                                            End If
                                        End If
                                    End If
                            End Select
                        Next
                    End If
                End If
            End If
            ' Result is the sum of every switching call's return, so a negative from one call can
            ' be outweighed. For example, 3 from one call and -1 from another give 2 and a True
            ' return.
            If Result < 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

End Class
End Namespace
