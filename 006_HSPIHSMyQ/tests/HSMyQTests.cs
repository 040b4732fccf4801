using System;
using System.Linq;
using MyQNet;
using Xunit;

namespace HSMyQ.Tests
{
    /// <summary>Each test runs its own MyQ cloud stand-in (a gateway, a closed garage door, a lamp that is off) on a free loopback port.</summary>
    public class HSMyQTests
    {
        private const string Account = "[GENERAL]\nusername=user@example.com\npassword=secret\n";

        private static MyQCloud NewCloud() => new MyQCloud(PluginSession.FreePort());

        /// <summary>The plug-in with the MyQ client sent to the cloud stand-in, in a new folder whose HSMyQ.ini holds the given lines.</summary>
        private static PluginSession Start(string cloudUrl, string iniLines = null) =>
            new PluginSession("HSMyQ", iniLines, null, "MYQ_URL=" + cloudUrl);

        private static Device Find(MyQCloud cloud, string serialNumber) => cloud.Devices.First(d => d.SerialNmuber == serialNumber);

        [Fact]
        public void GeneralSettingsKeepThePollIntervalAndSignInWithNewCredentials()
        {
            using (MyQCloud cloud = NewCloud())
            using (var s = Start(cloud.Url))
            {
                // The value 3 is not taken, since the settings still show 30 afterwards, while 10
                // is written to the INI.
                s.Send("setting settings-general.pollinginterval 3");
                Assert.Contains("(Polling Interval (in seconds)) = 30", s.Send("settings"));
                s.Send("setting settings-general.pollinginterval 10");
                Assert.Contains("poll_interval=10", s.Ini);

                // No Account text was given, so setting the credentials here makes the plug-in
                // sign in. The closed door appearing in the listing shows that a poll ran with
                // them.
                s.Send("setting settings-general.username user@example.com");
                s.Send("setting settings-general.password secret");
                s.WaitFor("devices", "Door = 0 Closed");
                string settings = s.Send("settings");
                Assert.Contains("settings-general.username (Username) = user@example.com", settings);
                // The settings listing masks the password, but the INI keeps it as plain text.
                Assert.Contains("settings-general.password (Password) = ******", settings);
                Assert.Contains("password=secret", s.Ini);
            }
        }

        [Fact]
        public void LoggingSettingsAreSavedAndKeptAcrossRestart()
        {
            using (var s = Start("http://127.0.0.1:1/"))
                s.CheckLoggingSettingsKeptAcrossRestart("post none action=none");
        }

        [Fact]
        public void PollingMakesDoorsAndLampsIntoDevicesThatFollowTheCloud()
        {
            using (MyQCloud cloud = NewCloud())
            using (var s = Start(cloud.Url, Account + "poll_interval=5\n"))
            {
                // With the gateway left out, the door and the lamp make up all four lines of the
                // listing.
                string devices = s.WaitFor("devices", "Lamp = 0 Off");
                Assert.Contains("Door = 0 Closed", devices);
                Assert.DoesNotContain("Gateway", devices);
                Assert.Equal(4, devices.Trim().Split('\n').Length);

                Find(cloud, "CG0001").State.DoorState = "stopped";
                Find(cloud, "LP0001").State.LampState = "on";
                s.WaitFor("devices", "Door = 4 Stopped");
                s.WaitFor("devices", "Lamp = 1 On");
            }
        }

        [Fact]
        public void DoorOpensAndLampTurnsOnAndFastPollingShowsIt()
        {
            using (MyQCloud cloud = NewCloud())
            using (var s = Start(cloud.Url, Account))
            {
                s.WaitFor("devices", "Lamp = 0 Off");
                // Account sets no poll_interval, so seeing Opening and then Open relies on the
                // plug-in reading the door again after its own command.
                s.Send($"set {s.Ref("Door")} 1");
                s.WaitFor("devices", "Door = 2 Opening");
                s.WaitFor("devices", "Door = 1 Open");
                Assert.Equal("open", Find(cloud, "CG0001").State.DoorState);

                s.Send($"set {s.Ref("Lamp")} 1");
                s.WaitFor("devices", "Lamp = 1 On");
                Assert.Equal("on", Find(cloud, "LP0001").State.LampState);
            }
        }

        [Fact]
        public void StatusLinksToSettingsUntilCredentialsAreSetAndAWrongPasswordIsLogged()
        {
            using (MyQCloud cloud = NewCloud())
            using (var s = Start(cloud.Url))
            {
                // Without credentials, the status answer links to the plug-in's settings page.
                Assert.Contains("href='/HSMyQ'", s.Send("status"));
                s.Send("setting settings-general.username user@example.com");
                s.Send("setting settings-general.password wrong");
                // With a wrong password the status still ends with Ok. The refusal shows up only
                // as a logged error and an empty device listing.
                Assert.Equal("Ok", s.Send("status").Trim().Split('\n').Last());
                s.WaitForOutput("[Error] HSMyQ: MyQ refused POST");
                Assert.Equal("no devices", s.Send("devices").Trim());
            }
        }
    }
}
