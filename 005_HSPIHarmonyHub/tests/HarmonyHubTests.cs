using System;
using System.Linq;
using System.Threading;
using Xunit;

namespace HarmonyHub.Tests
{
    /// <summary>One hub stand-in on 127.0.0.1:5222 (the port the plug-in uses) for all tests.</summary>
    public sealed class HubFixture : IDisposable
    {
        /// <summary>
        /// Shared by every test in the class, so the hub's state carries over from one test to the
        /// next.
        /// </summary>
        public HubServer Hub { get; } = new HubServer();
        public void Dispose() => Hub.Dispose();
    }

    public class HarmonyHubTests : IClassFixture<HubFixture>
    {
        /// <summary>
        /// Posts the add-hub form with the address where the fixture's hub listens.
        /// </summary>
        private const string AddHub = "post add-hub.html action=add-hub&ip-address=127.0.0.1";
        private readonly HubServer _hub;

        public HarmonyHubTests(HubFixture fixture) { _hub = fixture.Hub; }

        [Fact]
        public void LoggingSettingsAreSavedAndKeptAcrossRestart()
        {
            // The post is passed so that, once Debug logging is on, the session can look for the
            // PostBackProc log line in its answer.
            using (var s = new PluginSession("HarmonyHub"))
                s.CheckLoggingSettingsKeptAcrossRestart("post add-hub.html action=none");
        }

        [Fact]
        public void AddHubPairsSavesAndCreatesDevices()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                Assert.Contains("name=\"ip-address\"", s.Send("page add-hub.html"));
                Assert.Contains("successfully connected", s.Send(AddHub));
                string devices = s.Send("devices");
                foreach (string name in new[] { "Harmony Hub", "Current Activity = -1", "TV = -1 No Status", "Amplifier = -1", "Sleep Timer = -1 Not Set" })
                    Assert.Contains(name, devices);
                // The pairing stores a 32-character lowercase hex access token and the hub's
                // address in the INI file.
                Assert.Matches("###accesstoken=[0-9a-f]{32}", s.Ini);
                Assert.Contains("###ipaddress=127.0.0.1", s.Ini);
            }
        }

        [Fact]
        public void AddHubRefusesMissingDuplicateAndUnreachableAddresses()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                Assert.Contains("error: missing ip-address", s.Send("post add-hub.html action=add-hub"));
                Assert.Contains("error while connecting to Hub 127.0.0.2", s.Send("post add-hub.html action=add-hub&ip-address=127.0.0.2"));
                Assert.Equal("no devices", s.Send("devices").Trim());
                s.Send(AddHub);
                Assert.Contains("error: a hub with this IP Address (127.0.0.1) already exists", s.Send(AddHub));
                Assert.DoesNotContain("127.0.0.2", s.Ini);
            }
        }

        [Fact]
        public void ManageHubsListsRenamesReaddressesSyncsAndDeletes()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                // The manage page is refused until a hub exists.
                Assert.StartsWith("error: page not registered", s.Send("page manage-hubs.html"));
                s.Send(AddHub);
                // Splitting the GetHubs JSON on quotes puts the first property's value at index 3,
                // e.g. [{"K":"x1",... gives "[{", "K", ":", "x1".
                string id = s.Send("function GetHubs").Split('"')[3];
                Assert.Contains($"<td>{id}</td>", s.Send("page manage-hubs.html"));
                Assert.Contains("Can't find Hub nope", s.Send("post manage-hubs.html action=sync_hub&hub-id=nope"));

                Assert.Contains("PAGE_REFRESH", s.Send($"post manage-hubs.html action=save_hub&hub-id={id}&hub-name=Living+Room&hub-ip-address=localhost"));
                // The root device comes first in the list, so the rename shows there.
                Assert.Contains("Living Room", s.Send("devices").Split('\n')[0]);
                Assert.Contains("###name=Living Room", s.Ini);
                Assert.Contains("###ipaddress=localhost", s.Ini);
                Assert.Contains("\"IsConnected\":true", s.Send("function GetHubs"));

                Assert.Contains("PAGE_REFRESH", s.Send($"post manage-hubs.html action=sync_hub&hub-id={id}"));
                // After a sync there are still exactly the five devices that the pairing made.
                Assert.Equal(5, s.Send("devices").Split('\n').Length);

                s.Send($"post manage-hubs.html action=delete_hub&hub-id={id}");
                Assert.Equal("no devices", s.Send("devices").Trim());
                Assert.DoesNotContain(id, s.Ini);
                Assert.Equal("[]", s.Send("function GetHubs").Trim());
            }
        }

        [Fact]
        public void CurrentActivityStartsTheActivityAndShowsTheHubsChange()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                s.Send(AddHub);
                s.Send($"set {s.Ref("Current Activity")} 1002");
                // The change reaches the device only after a round trip through the hub, so the
                // test polls instead of reading once.
                s.WaitFor("devices", "Current Activity = 1002 Listen to Music");
                Assert.Equal("1002", _hub.CurrentActivity);
            }
        }

        [Fact]
        public void SleepTimerIsSetPolledAndCancelled()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                s.Send(AddHub);
                int timer = s.Ref("Sleep Timer");
                // 900 s is 15 minutes. The hub counts down, so a reading a few seconds later lies
                // between 890 and 899, shown as 00:14:50 to 00:14:59.
                s.Send($"set {timer} 900");
                s.WaitFor("devices", "Sleep Timer = 89");
                Assert.Matches(@"Sleep Timer = 89\d 00:14:5\d", s.Send("devices"));
                // -1 cancels the timer, both on the device and in the hub.
                s.Send($"set {timer} -1");
                s.WaitFor("devices", "Sleep Timer = -1 Not Set");
                Assert.Equal(-1, _hub.SleepTimerId);
            }
        }

        [Fact]
        public void DeviceFeatureSendsTheChosenCommand()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                s.Send(AddHub);
                int tv = s.Ref("TV");
                // The count is taken here because earlier tests may already have pressed keys on
                // the shared hub.
                int before = _hub.KeysPressed.Count;
                // 257 ((1 << 8) | 1) should send ChannelDown to device 101. The feature shows -1
                // again afterwards, and the sends of 512 and -1 press no further key.
                s.Send($"set {tv} {(1 << 8) | 1}");
                Assert.Contains("ChannelDown", _hub.KeysPressed.Last());
                Assert.Contains("\"deviceId\":\"101\"", _hub.KeysPressed.Last());
                Assert.Contains($"{tv} TV = -1", s.Send("devices"));
                s.Send($"set {tv} {2 << 8}");
                s.Send($"set {tv} -1");
                Assert.Equal(before + 1, _hub.KeysPressed.Count);
            }
        }

        [Fact]
        public void StatusLinksToAddHubUntilAHubExistsAndSavedHubsReconnectAtStart()
        {
            using (var s = new PluginSession("HarmonyHub"))
            {
                // While no hub exists, the status links to the add-hub page.
                Assert.Contains("href='/HarmonyHub/add-hub.html'", s.Send("status"));
                Assert.Equal("[]", s.Send("function GetHubs").Trim());
                s.Send(AddHub);
                Assert.Contains("Ok", s.Send("status").Split('\n').Select(line => line.Trim()));
                // The restart keeps the same folder, so the saved INI settings are what the hub
                // reconnects from.
                s.Restart();
                Assert.Contains("Ok", s.Send("status").Split('\n').Select(line => line.Trim()));
                // Reconnecting at start runs in the background, so the test polls until it reports
                // a connection.
                Assert.Contains("\"IpAddress\":\"127.0.0.1\",\"Name\":\"Harmony Hub\",\"IsConnected\":true", s.WaitFor("function GetHubs", "IsConnected\":true"));
                s.WaitFor("devices", "Sleep Timer = -1 Not Set");
            }
        }
    }
}
