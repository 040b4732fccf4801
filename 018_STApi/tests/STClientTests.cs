using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using SmartThingsCloud;
using STApi;
using Xunit;

namespace STApi.Tests
{
    public class STClientTests : System.IDisposable
    {
        readonly CloudServer _cloud;
        readonly List<string> _log = new List<string>();
        readonly STClient _client;

        public STClientTests()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            _cloud = new CloudServer(port);
            _cloud.Start();
            _client = new STClient((text, args) => _log.Add(text), () => true) { BaseUrl = _cloud.Url + "/v1" };
        }

        public void Dispose() => _cloud.Stop();

        [Fact]
        public void ReadsPagedDevicesRunsCommandsAndScenesWithTheTokenMasked()
        {
            var token = _cloud.IssueToken();
            _client.SetAccessToken(token);
            _cloud.PageSize = 1;

            var page = _client.GetDevices(null, null, null, null);
            var devices = new List<Device>(page.Items);
            while (page._links?.Next != null)
            {
                page = _client.GetNextPage(page._links.Next, () => _client.GetDevices(null, null, null, null));
                devices.AddRange(page.Items);
            }
            Assert.Equal(new[] { "lamp-1", "thermostat-1", "motion-1", "virtual-1" }, devices.Select(d => d.DeviceId));
            Assert.Equal(DeviceIntegrationType.Virtual, devices[3].Type);
            Assert.Equal("switchLevel", devices[0].Components[0].Capabilities[1].Id);

            _client.ExecuteDeviceCommands(new DeviceCommandsRequest { Commands = new List<DeviceCommand> {
                new DeviceCommand { Component = "main", Capability = "switchLevel", Command = "setLevel", Arguments = new List<object> { 42 } } } }, "lamp-1");
            var level = _client.GetDeviceStatus("lamp-1").Components["main"]["switchLevel"]["level"];
            Assert.Equal(42L, level.Value);
            Assert.Equal("%", level.Unit);

            var goodNight = _client.ListScenes(null).Items.Single(s => s.SceneName == "Good Night");
            _client.ExecuteScene(goodNight.SceneId, null);
            Assert.Equal(62L, _client.GetDeviceStatus("thermostat-1").Components["main"]["thermostat"]["heatingSetpoint"].Value);

            Assert.Contains(_log, l => l.Contains("Bearer ***"));
            Assert.DoesNotContain(_log, l => l.Contains(token));
        }

        [Fact]
        public void UnknownTokenThrowsSTException()
        {
            _client.SetAccessToken("not-a-token");
            var e = Assert.Throws<STException>(() => _client.ListLocations());
            Assert.Equal(401, e.StatusCode);
        }
    }
}
