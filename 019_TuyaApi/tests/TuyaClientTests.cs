using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using TuyaApi;
using TuyaCloud;
using Xunit;

namespace TuyaApi.Tests
{
    public class TuyaClientTests : IDisposable
    {
        const string Secret = "YOUR_CLIENT_SECRET";
        readonly TuyaCloudServer _cloud;

        public TuyaClientTests()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _cloud = new TuyaCloudServer(port, Secret, File.ReadAllText("devices.json"));
            _cloud.Start();
            Environment.SetEnvironmentVariable("TUYA_API_URL", _cloud.Url);
        }

        public void Dispose()
        {
            _cloud.Dispose();
        }

        TuyaClient LoggedInClient(string secret = Secret)
        {
            var client = new TuyaClient("YOUR_CLIENT_ID", secret);
            client.AccessToken = client.GetAccessToken("code-from-login");
            return client;
        }

        [Fact]
        public void SignsInReadsDevicesAndControlsOne()
        {
            var client = LoggedInClient();
            Assert.Equal(_cloud.Uid, client.AccessToken.Uid);

            var lamp = client.GetUserDevices().Single(d => d.Category == "dj");
            var specs = client.GetDeviceSpecifications(lamp.DeviceId);
            Assert.Contains(specs.Functions, f => f.Code == "bright_value_v2" && f.Values.Contains("1000"));

            var commands = new DeviceCommands { Commands = new List<DeviceStatus> {
                new DeviceStatus { Code = "switch_led", Value = true },
                new DeviceStatus { Code = "colour_data_v2", Value = new HSVColor { H = 120, S = 500, V = 800 } } } };
            Assert.True(client.ControlDevice(lamp.DeviceId, commands));

            var status = client.GetUserDevices().Single(d => d.DeviceId == lamp.DeviceId).Status;
            Assert.Equal(true, status.Single(s => s.Code == "switch_led").Value);
            Assert.Contains("\"h\":120", (string)status.Single(s => s.Code == "colour_data_v2").Value);
        }

        [Fact]
        public void ExpiredTokenIsRefreshedBeforeTheCall()
        {
            var client = LoggedInClient();
            var old = client.AccessToken;
            old.Timestamp -= old.ExpireTime * 1000 + 1;
            int updates = 0;
            client.TokenUpdated += (s, e) => updates++;

            Assert.NotEmpty(client.GetUserDevices());
            Assert.Equal(1, updates);
            Assert.NotEqual(old.AccessToken, client.AccessToken.AccessToken);
            Assert.False(client.AccessToken.IsExpired());
            // the old refresh token is spent
            client.AccessToken = old;
            Assert.Equal(1012, Assert.Throws<TuyaException>(() => client.GetUserDevices()).Code);
        }

        [Fact]
        public void ServiceAndHttpErrorsRaiseTheirExceptions()
        {
            Assert.Equal(1004, Assert.Throws<TuyaException>(() => LoggedInClient("wrong secret")).Code);

            var client = LoggedInClient();
            var lamp = client.GetUserDevices().First().DeviceId;
            var bad = new DeviceCommands { Commands = new List<DeviceStatus> { new DeviceStatus { Code = "work_mode", Value = "disco" } } };
            Assert.Equal(2008, Assert.Throws<TuyaException>(() => client.ControlDevice(lamp, bad)).Code);

            Assert.Equal(404, Assert.Throws<TuyaHttpException>(() => client.GetUserList("tuyasmart", 1, 10)).StatusCode);
        }

        [Fact]
        public void TokenIsSavedAndRestoredAsJson()
        {
            Assert.Null(Token.FromJson(""));
            var token = LoggedInClient().AccessToken;
            var restored = Token.FromJson(token.ToJson());
            Assert.Equal(token.RefreshToken, restored.RefreshToken);
            Assert.Equal(token.Timestamp, restored.Timestamp);
            Assert.False(restored.IsExpired());
        }

        [Fact]
        public void CategoriesLoadTheCategoryDataFile()
        {
            var light = new Categories().Items["dj"];
            Assert.Equal(24, light.GetFunction("colour_data_v2").DpId);
            Assert.Equal("Switch", light.GetFunction("switch_led").Name);
        }
    }
}
