Imports System.Text.RegularExpressions
Imports System.Threading
Imports ZWaveController
Imports Xunit

''' <summary>The plug-in's pages (job 4) and its event action and trigger (job 5), typed on the stand-in host.</summary>
<Collection("plugin")>
Public Class PagesAndEventsTests
    Private ReadOnly f As PluginFixture

    Public Sub New(ByVal fixture As PluginFixture)
        f = fixture
    End Sub

    Private Shared Sub Until(ByVal what As String, ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim limit As Date = Now.AddSeconds(seconds)
        While Not done() AndAlso Now < limit
            Thread.Sleep(100)
        End While
        Assert.True(done(), what)
    End Sub

    ''' <summary>A device config post that starts a function; the host's timer then calls again until it is done.</summary>
    Private Sub ConfigPost(ByVal data As String, Optional ByVal ref As Integer = 4)
        f.Run("configpost " & ref & " " & data, "Callback")
        f.Run("configpost " & ref, "CallbackOnce", 60)
    End Sub

    <Fact>
    Public Sub PagesShowAndSave()
        f.Import()
        f.Run("post ZWaveConfig id=gSendTimeout&gSendTimeout=9000", "gSendTimeout_div")
        f.Run("page ZWaveConfig", "value=""9000""")
        f.Run("page ZWaveWho", "Multilevel Sensor")
        f.Run("post ZWaveScenes scene_name_add=Evening&Network=C0DE0001&id=scene_name_add", "REFRESH")
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Evening&scene_device_add=3", "REFRESH")
        f.Run("page ZWaveScenes", "delete_device_3")
        f.Run("post ZWaveLocks ConfirmAddCode=Yes&ConfirmAddCodeHomeID=C0DE0001&ConfirmAddCodeNodeID=5&lockuser=Ann&lockpin=1234", "REFRESH")
        f.Run("page ZWaveLocks", "DeletePinCode_C0DE0001_5_")
        ' A second code finds a free slot too (the lock hasn't reported its count: up to 32).
        f.Run("post ZWaveLocks ConfirmAddCode=Yes&ConfirmAddCodeHomeID=C0DE0001&ConfirmAddCodeNodeID=5&lockuser=Bob&lockpin=5678", "REFRESH")
        Until("second code", Function() f.Controller.Node(5).UserCodes.Values.Any(Function(c) Text.Encoding.ASCII.GetString(c, 1, c.Length - 1) = "5678"))
        ' The node's associations and settings show in the sliders of its device's config page (ZWaveAssoc, ZWaveNodeSettings).
        ConfigPost("node_associations_slider=tab_open")
        ConfigPost("assoc_node=4&assoc_group=1&zwave_destination=1&add_association=Submit")
        f.Run("config 4", "del_1_1_0")
        ConfigPost("node_settings_slider=tab_open")
        f.Run("config 4", "set_GENERIC")
        ConfigPost("ZWCONFIG=TRUE&parm_GENERIC=3&value_GENERIC=7&size_GENERIC=1&id=set_GENERIC")
        Until("setting", Function() f.Controller.Node(4).Parameters.ContainsKey(3) AndAlso f.Controller.Node(4).Parameters(3)(0) = 7)
        f.Run("config 4", "id=""value_GENERIC"" name=""value_GENERIC"" size=""4"" value=""7""")
    End Sub

    <Fact>
    Public Sub PollBringsTheNodesOwnChange()
        f.Import()
        f.Controller.Node(3).SetLevel(25)
        f.Run("poll 3", "device 3 GE-Jasco Dimmer Switch-Sensor = 25")
    End Sub

    <Fact>
    Public Sub ActionsReachTheNodesAndASceneReportFiresTheTrigger()
        f.Import()
        Dim act As String = "action 1 Network=C0DE0001&ZWAType="
        f.Run(act & "1&Location1=All&Location2=All", "HandleAction: True")
        Until("all off", Function() f.Controller.Node(2).Level = 0 AndAlso f.Controller.Node(3).Level = 0)
        f.Run(act & "2&Location1=All&Location2=All", "HandleAction: True")
        Until("all on", Function() f.Controller.Node(2).Level = 255 AndAlso f.Controller.Node(3).Level > 0)
        ' A scene made and deployed on the Scenes page is picked in the action's scene list (its first entry).
        f.Run("post ZWaveScenes scene_name_add=Morning&Network=C0DE0001&id=scene_name_add", "REFRESH")
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Morning&home_scene_number=2&scene_device_add=3", "REFRESH")
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Morning&home_scene_number=2&scene_device_add=2", "REFRESH")
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Morning&scene_level_3=30", "REFRESH")
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Morning&scene_level_2=255", "REFRESH")
        ' The switch is off while the scene is deployed: its On comes from the scene's level.
        f.Controller.Node(2).SetLevel(0)
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Morning&home_scene_number=2&savereprogram=Save", "REFRESH")
        f.Run(act & "4&ZWSceneSelect=K0", "HandleAction: True")
        Until("scene on", Function() f.Controller.Node(3).Level = 30 AndAlso f.Controller.Node(2).Level = 255)
        f.Run(act & "3&ZWSceneSelect=K0", "HandleAction: True")
        Until("scene off", Function() f.Controller.Node(3).Level = 0 AndAlso f.Controller.Node(2).Level = 0)
        f.Controller.Node(2).SetLevel(255)
        f.Run(act & "6&PollNodeRoot=2", "device 2 GE-Jasco Switch-Sensor = 255")
        f.Run(act & "14&ConfigParamDevice=4&ConfigSetParm=9&ConfigSetSize=1&ConfigSetVal=42", "HandleAction: True")
        Until("parameter", Function() f.Controller.Node(4).Parameters.ContainsKey(9) AndAlso f.Controller.Node(4).Parameters(9)(0) = 42)
        ' The lock's settings page reads how many user codes it holds; a code can then be set in one of them.
        ConfigPost("node_settings_slider=tab_open", 8)
        f.Run("config 8", "User Codes and Status")
        f.Run(act & "9&UserDevice=8&UserCodeLocation=3&UserCode=4321", "HandleAction: True")
        Until("user code", Function() f.Controller.Node(5).UserCodes.ContainsKey(3))
        f.Run("trigger 1 Network=C0DE0001&TrigSceneID=5", "is ACTIVATED")
        Dim from As Integer = f.Log.Length
        f.Controller.Command("scene 4 5")
        f.WaitFor(from, "Host: trigger fired: Z-Wave trigger 1", 20)
    End Sub

    <Fact>
    Public Sub SimpleAVActionReachesAnAVNodeAddedOnTheControllersPageAndItsRemovalLeavesTheOthers()
        f.Import()
        Dim from As Integer = f.Log.Length, joined As String = NodeOperation(3, "include av", "joined the network")
        Dim av As StandInNode = f.Controller.Node(Byte.Parse(joined.Split(" "c)(1)))
        f.WaitFor(from, "Child devices of node " & av.Id & " were created", 60)
        ' The node's Simple AV device is the last device made.
        from = f.Log.Length
        f.Run("devices", "A/V Controller")
        ' Its answer comes after the whole device list, so the list has been read to its end.
        f.Run("actions", "Z-Wave Actions")
        Dim dvRef As Integer = Regex.Matches(f.Log.Substring(from), "(?m)^(\d+)\t").Cast(Of Match).Max(Function(m) CInt(m.Groups(1).Value))
        f.Run("action 1 Network=C0DE0001&ZWAType=15&SimpleAVDevice=" & dvRef & "&SimpleAVCommand=39&SimpleAVKey=0", "HandleAction: True")
        Until("AV SET", Function() av.LastAvCommand = 39)
        ' Remove node: the re-import that follows leaves the other nodes' devices as they were.
        from = f.Log.Length
        NodeOperation(5, "exclude " & av.Id, "left the network")
        f.WaitFor(from, "Child devices of node 4 were created", 60)
        f.Controller.Node(3).SetLevel(60)
        f.Run("poll 3", "device 3 GE-Jasco Dimmer Switch-Sensor = 60")
        f.Controller.Node(2).SetLevel(0)
        f.Run("action 1 Network=C0DE0001&ZWAType=6&PollNodeRoot=2", "device 2 GE-Jasco Switch-Sensor = 0")
    End Sub

    <Fact>
    Public Sub ScenesPageShowsTheSceneNamedInItsQuery()
        f.Import()
        f.Run("post ZWaveScenes scene_name_add=Night&Network=C0DE0001&id=scene_name_add", "REFRESH")
        f.Run("post ZWaveScenes Network=C0DE0001&select_scene=Night&scene_device_add=2", "REFRESH")
        f.Run("page ZWaveScenes Network=C0DE0001&Select_Scene=Night", "delete_device_2")
    End Sub

    <Fact>
    Public Sub UserCodeActionTakesTheLocksLastSlot()
        f.Import()
        ' The lock reports 32 code slots; slot 32 is a valid location.
        ConfigPost("node_settings_slider=tab_open", 8)
        f.Run("action 1 Network=C0DE0001&ZWAType=9&UserDevice=8&UserCodeLocation=32&UserCode=4321", "Set user code <b><font class=""event_Txt_Selection"">32<")
        Until("last slot", Function() f.Controller.Node(5).UserCodes.ContainsKey(32))
    End Sub

    <Fact>
    Public Sub FullOptimizeOfANodeThatAnswersSucceeds()
        f.Import()
        ' The node config tab's Full Optimize button; the stand-in's neighbour update ends DONE.
        ConfigPost("ref=3&Optimize_Regular=Full+Optimize", 3)
        Assert.Contains(">Optimization succeeded<", f.Run("config 3", "functionmessage"))
    End Sub

    <Fact>
    Public Sub AStoredLockCodesFileThatCannotBeReadIsKept()
        f.Import()
        Dim file As String = IO.Path.Combine(IO.Path.GetDirectoryName(f.Exe), "Data", "Z-Wave", "lock_pin_codes.json.enc")
        IO.File.WriteAllText(file, "HSENC2c3RvcmVkIGVsc2V3aGVyZQ==")
        Try
            f.Restart()
            f.Run("post ZWaveLocks ConfirmAddCode=Yes&ConfirmAddCodeHomeID=C0DE0001&ConfirmAddCodeNodeID=5&lockuser=Cy&lockpin=2468", "REFRESH")
            Assert.Equal("HSENC2c3RvcmVkIGVsc2V3aGVyZQ==", IO.File.ReadAllText(file))
        Finally
            IO.File.Delete(file)
            ' The restart left the host without triggers; the scene trigger test counts on one set before its own.
            f.Run("trigger 1 Network=C0DE0001&TrigSceneID=5", "is ACTIVATED")
        End Try
    End Sub

    <Fact>
    Public Sub NetworkBackupNamesTheHighestNodeAsTheLastUsed()
        f.Import()
        Dim from As Integer = f.Log.Length
        Until("backup", Function()
                            f.Run("post ZWaveControllers action=updatetime", "[")
                            f.Run(String.Format("post ZWaveControllers OpSelect_{0}=24&id=GO_{0}-24", PluginFixture.Unique), "[")
                            Return f.Log.Substring(from).Contains("Done!")
                        End Function, 90)
        For Each backup As String In IO.Directory.GetFiles(IO.Path.Combine(IO.Path.GetDirectoryName(f.Exe), "Data", "Z-Wave"), "*.nodes")
            Dim json As String = IO.File.ReadAllText(backup)
            Dim highest As Integer = Regex.Matches(json, """nodeId"":""?(\d+)").Cast(Of Match).Max(Function(m) CInt(m.Groups(1).Value))
            Assert.Equal(highest, CInt(Regex.Match(json, """lastUsedNodeId"":(\d+)").Groups(1).Value))
        Next
    End Sub

    <Fact>
    Public Sub AFirmwareUploadIsTakenFromTheTempFolder()
        f.Import()
        Dim upload As String = IO.Path.Combine(f.Folder, "upload.tmp")
        IO.File.WriteAllText(upload, ":00000001FF")
        f.Run("configpost 4 firmwarefile=true&ref=4&uploader_original_file=device.hex&uploader_temp_file=" & Uri.EscapeDataString(upload), "CallbackOnce")
        Assert.True(IO.File.Exists(IO.Path.Combine(f.Folder, "device.hex")))
    End Sub

    ''' <summary>
    ''' Starts a Controllers page function (OpSelect N; it starts once the page's timer post has
    ''' closed the one before it) until the node typed on the stand-in answers.
    ''' </summary>
    Private Function NodeOperation(ByVal op As Integer, ByVal typed As String, ByVal answer As String) As String
        Dim from As Integer = f.Log.Length, said As String = ""
        Until(typed, Function()
                         If Not f.Log.Substring(from).Contains("ABORT_") Then
                             f.Run("post ZWaveControllers action=updatetime", "[")
                             f.Run(String.Format("post ZWaveControllers OpSelect_{0}={1}&id=GO_{0}-{1}", PluginFixture.Unique, op), "[")
                         End If
                         If Not said.EndsWith(answer) Then said = f.Controller.Command(typed)
                         Return said.EndsWith(answer)
                     End Function)
        Return said
    End Function
End Class
