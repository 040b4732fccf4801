Imports System.IO
Imports HomeSeer3.StandIn
Imports Mochad
Imports Xunit

''' <summary>
''' Starts the mochad stand-in and then the plug-in's own Main, which connects to the stand-in host in
''' this process; the tests type host commands and read what reaches the interface.
''' </summary>
Partial Public Class PluginFixture
    Public ReadOnly Mochad As New MochadStandIn()
    Public ReadOnly Host As StandInHost

    Public Sub New()
        If Directory.Exists(StandInHost.ConfigFolder) Then Directory.Delete(StandInHost.ConfigFolder, True)
        Mochad.Start()
        Host = StartMain(GetType(HSPI_CM15A.HSPI), "CM15A")
        WaitFor(Function() Mochad.ClientCount > 0)
    End Sub

    ''' <summary>Runs a host command and returns the lines that reach the interface from it.</summary>
    Public Function Sent(ByVal command As String, ByVal lines As Integer) As List(Of String)
        Dim from As Integer = Mochad.Received.Count
        Host.Execute(command)
        Return Mochad.WaitForLines(from, lines)
    End Function

    ''' <summary>Adds a device through the config tab, as a user adding an X10 device does.</summary>
    Public Function AddDevice(ByVal ref As Integer, ByVal address As String, ByVal type As Integer) As Scheduler.Classes.DeviceClass
        Host.Execute("config " & ref)
        Host.Execute("configpost " & ref & " HouseCode=" & address.Substring(0, 1) & "&DeviceCode=" & address.Substring(1) & "&DeviceType=" & type)
        Return Host.GetDeviceByRef(ref)
    End Function
End Class

Partial Public Class PluginTests
    ' The action and trigger commands with the form fields that the event page posts.
    Private Function Action(ByVal house As String, ByVal unit As String, ByVal command As String, ByVal value As String) As String
        Return String.Format("action 1 HouseCodes_{0}={1}&DeviceCodes_{0}={2}&Commands_{0}={3}&Value_{0}={4}", f.Host.NextUID, house, unit, command, value)
    End Function

    Private Function Trigger(ByVal house As String, ByVal unit As String, ByVal command As Integer) As String
        Return String.Format("trigger 1 HouseCodes_{0}={1}&DeviceCodes_{0}={2}&Commands_{0}={3}", f.Host.NextUID, house, unit, command)
    End Function

    <Fact>
    Public Sub ConfigTabAddsDeviceWithItsPairs()
        Assert.Contains("name=""HouseCode""", f.Host.Execute("config 11"))
        f.Host.Execute("configpost 11 HouseCode=C&DeviceCode=5&DeviceType=1")
        Dim dimmer As Scheduler.Classes.DeviceClass = f.Host.GetDeviceByRef(11)
        Assert.Equal("CM15A", dimmer.Interface(Nothing))
        Assert.Equal("C5", dimmer.Code(Nothing))
        Assert.Equal({"Off", "On", "Level 40%"}, dimmer.VSPairs.Select(Function(p) p.StatusText(40)))

        Dim switch As Scheduler.Classes.DeviceClass = f.AddDevice(12, "C6", 4)
        Assert.False(switch.Can_Dim(Nothing))
        Assert.Equal({"Off", "On"}, switch.VSPairs.Select(Function(p) p.Status))
        Assert.Contains("selected>C<", f.Host.Execute("config 11"))
    End Sub

    <Fact>
    Public Sub SetSendsOnOffAndRelativeDim()
        f.AddDevice(21, "F2", 1)
        Assert.Equal({"pl F2 on"}, f.Sent("set 21 100", 1))
        Assert.Equal({"pl F2 dim 12"}, f.Sent("set 21 60", 1))
        Assert.Equal({"pl F2 bright 6"}, f.Sent("set 21 80", 1))
        Assert.Equal({"pl F2 off"}, f.Sent("set 21 0", 1))
        Assert.Equal(0.0, f.Host.DeviceValueEx(21))
    End Sub

    <Fact>
    Public Sub SendCommandActionSendsItsLines()
        Assert.Equal(Enumerable.Range(1, 16).Select(Function(i) "pl G" & i & " on"), f.Sent(Action("G", "All", 2, ""), 16))
        ' With no command chosen the plug-in answers that the action is not configured: the form comes again, for the same UID.
        Dim uid As Integer = f.Host.NextUID
        Assert.StartsWith("UID " & uid & ": ", f.Host.Execute(Action("G", "4", "", "")))
        Assert.Equal({"pl G4 dim 6"}, f.Sent(Action("G", "4", 4, "20"), 1))
        Assert.Equal({"pl G5 bright 31", "pl G5 dim 15"}, f.Sent(Action("G", "5", 8, "50"), 2))
    End Sub

    <Fact>
    Public Sub ReceiveCommandTriggerFiresOnMatchOnly()
        Dim uidUnit As Integer = f.Host.NextUID
        Assert.Contains("On command on Housecode H from Unitcode 3", f.Host.Execute(Trigger("H", "3", 2)))
        Assert.StartsWith("UID ", f.Host.Execute(Trigger("H", "", 2)))
        Dim uidHouse As Integer = f.Host.NextUID
        f.Host.Execute(Trigger("J", "All", 3))
        Dim fired = Function(uid As Integer) f.Host.FiredTriggers.Any(Function(t) t.UID = uid)

        f.Mochad.Send("Rx PL HouseUnit: H4 Func: On")
        f.Mochad.Send("Rx PL HouseUnit: H3 Func: Off")
        f.Mochad.Send("Rx PL HouseUnit: J12 Func: Off")
        Assert.True(PluginFixture.WaitFor(Function() fired(uidHouse)))
        Assert.False(fired(uidUnit))
        f.Mochad.Send("Rx PL HouseUnit: H3 Func: On")
        Assert.True(PluginFixture.WaitFor(Function() fired(uidUnit)))
    End Sub

    <Fact>
    Public Sub ReceivedCommandsUpdateTheDevice()
        f.AddDevice(31, "K12", 1)
        f.AddDevice(32, "K1", 1)
        f.Host.SetDeviceValueByRef(31, 80, False)
        f.Mochad.Send("Rx PL HouseUnit: K12 Func: Dim(16)")
        Assert.True(PluginFixture.WaitFor(Function() f.Host.DeviceValueEx(31) = 28))
        f.Mochad.Send("Rx PL HouseUnit: K12 Func: On")
        Assert.True(PluginFixture.WaitFor(Function() f.Host.DeviceValueEx(31) = 100))
        Assert.Equal(0.0, f.Host.DeviceValueEx(32))
        ' The plug-in stores the device's own record after it sets the host's value.
        Assert.True(PluginFixture.WaitFor(Function() CType(HSPI_CM15A.utils.PEDGet(f.Host.GetDeviceByRef(31).PlugExtraData_Get(Nothing), "X15Device"), HSPI_CM15A.Classes.X15_Device).Value = 100))
    End Sub
End Class
