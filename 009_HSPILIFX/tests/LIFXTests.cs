using System.IO;
using System.Linq;
using LifxNet;
using Xunit;

namespace LIFX.Tests
{
    /// <summary>Each test runs its own bulb stand-in (a colour bulb with infrared and a white bulb) on a free loopback port.</summary>
    public class LIFXTests
    {
        /// <summary>
        /// Porch opens the [DEVICES] section, while Hall has no section line, so Hall is only used
        /// appended after Porch.
        /// </summary>
        private const string Porch = "[DEVICES]\nd0:73:d5:00:00:01###label=Porch\nd0:73:d5:00:00:01###host=127.0.0.1\nd0:73:d5:00:00:01###port=PORT\nd0:73:d5:00:00:01###productid=29\n";
        private const string Hall = "d0:73:d5:00:00:02###label=Hall\nd0:73:d5:00:00:02###host=127.0.0.1\nd0:73:d5:00:00:02###port=PORT\nd0:73:d5:00:00:02###productid=10\n";

        /// <summary>The plug-in with discovery sent to the bulb stand-in's port, in a new folder whose LIFX.ini holds the given lines (PORT: that port), or in an old folder.</summary>
        private static PluginSession Start(int bulbPort, string iniLines = null, string folder = null) =>
            new PluginSession("LIFX", iniLines?.Replace("PORT", bulbPort.ToString()), folder, "LIFX_PORT=" + bulbPort);

        [Fact]
        public void LoggingSettingsAreSavedAndKeptAcrossRestart()
        {
            // Port 0 and no BulbServer: only the logging settings are checked.
            using (var s = Start(0))
                s.CheckLoggingSettingsKeptAcrossRestart("post manage-devices.html action=none");
        }

        [Fact]
        public void ManageDevicesDiscoversSyncsAndDeletesBulbs()
        {
            using (var bulbs = new BulbServer(0))
            using (var s = Start(bulbs.Port))
            {
                // The client is made on a background task; the status asks for discovery once it is there.
                s.WaitFor("status", "Manage Devices");
                Assert.Contains("Discovery completed", s.Send("post manage-devices.html action=discover_devices"));
                string devices = s.Send("devices");
                Assert.Equal(12, devices.Trim().Split('\n').Length);
                Assert.Contains("Infrared Level", devices);
                Assert.Contains("d0:73:d5:00:00:02###productid=10", s.Ini);
                Assert.Contains("\"MacAddress\":\"d0:73:d5:00:00:01\",\"ProductName\":\"LIFX+ A19\"", s.Send("page manage-devices.html"));

                // Both refusals are answered on the page: a post with no device-id at all, and an
                // id that matches no bulb.
                Assert.Contains("Device ID is Missing", s.Send("post manage-devices.html action=sync_device"));
                Assert.Contains("Can't find Device nope", s.Send("post manage-devices.html action=delete_device&device-id=nope"));

                bulbs.Bulbs[0].Power = 65535;
                s.Send("post manage-devices.html action=sync_device&device-id=d0:73:d5:00:00:01");
                Assert.Equal(12, s.WaitFor("devices", "Status = 1 On").Trim().Split('\n').Length);

                // Delete removes Hall from the listing, from the INI and from GetDevices alike.
                s.Send("post manage-devices.html action=delete_device&device-id=d0:73:d5:00:00:02");
                Assert.DoesNotContain("Hall", s.Send("devices"));
                Assert.DoesNotContain("d0:73:d5:00:00:02", s.Ini);
                Assert.DoesNotContain("Hall", s.Send("function GetDevices"));
            }
        }

        [Fact]
        public void ControlsReachTheBulbAndChangesInOneCallMakeOneColourCommand()
        {
            using (var bulbs = new BulbServer(0))
            using (var s = Start(bulbs.Port, Porch))
            {
                Bulb porch = bulbs.Bulbs[0];
                s.WaitFor("devices", "Status = 0 Off");
                s.Send($"set {s.Ref("Status")} 1");
                s.WaitFor("devices", "Status = 1 On");

                // Commands recorded before the setmulti are skipped, so only those it caused are
                // compared.
                int before = bulbs.Commands.Count;
                s.Send($"setmulti {s.Ref("Hue")} 180 {s.Ref("Saturation")} 50 {s.Ref("Brightness")} 40");
                s.WaitFor("devices", "Hue = 180");
                // Hue, saturation and brightness changed in one setmulti become a single SetColor.
                // The bulb holds them on a 0–65535 scale: 180° is half a turn (32768), 50% is
                // 32768, and 40% of 65535 is 26214.
                Assert.Equal(new[] { "d0:73:d5:00:00:01 SetColor" }, bulbs.Commands.Skip(before));
                Assert.Equal(new[] { 32768, 32768, 26214 }, new int[] { porch.Hue, porch.Saturation, porch.Brightness });

                s.Send($"setmulti {s.Ref("Color Control")} FF8000");
                // FF8000 has red full, green about half and blue zero, which gives a hue near 30°
                // with full saturation and brightness, hence 65535 for both. The trailing space
                // keeps the check from matching a longer number.
                s.WaitFor("devices", "Hue = 30 ");
                Assert.Equal(new[] { 65535, 65535 }, new int[] { porch.Saturation, porch.Brightness });

                // 30% of 65535 is 19660.5, and the bulb ends up holding 19660.
                s.Send($"set {s.Ref("Infrared Level")} 30");
                s.WaitFor("devices", "Infrared Level = 30");
                Assert.Equal(19660, porch.Infrared);

                s.Send($"set {s.Ref("Status")} 0");
                s.WaitFor("devices", "Status = 0 Off");
                // The bulb is off when the colour temperature is set; the command both turns it on
                // and sets 6500 K.
                s.Send($"set {s.Ref("Color Temperature")} 6500");
                s.WaitFor("devices", "Status = 1 On");
                Assert.Equal(6500, porch.Kelvin);
            }
        }

        [Fact]
        public void PollingShowsChangesMadeOnTheBulbAndOfflineWhenItIsGone()
        {
            using (var bulbs = new BulbServer(0))
            using (var s = Start(bulbs.Port, Porch + "d0:73:d5:00:00:01###pollinginterval=1\n"))
            {
                s.WaitFor("devices", "Status = 0 Off");
                Bulb porch = bulbs.Bulbs[0];
                // 32768 is shown as Brightness 50, and infrared 65535 as Infrared Level 100.
                porch.Brightness = 32768;
                porch.Infrared = 65535;
                porch.Power = 65535;
                string devices = s.WaitFor("devices", "Infrared Level = 100");
                Assert.Contains("Status = 1 On", devices);
                Assert.Contains("Brightness = 50", devices);
                // An unreachable bulb shows Status -1 Offline.
                porch.Online = false;
                s.WaitFor("devices", "Status = -1 Offline");
            }
        }

        [Fact]
        public void ConfigPageChangesThePollingIntervalAtOnce()
        {
            using (var bulbs = new BulbServer(0))
            using (var s = Start(bulbs.Port, Porch))
            {
                s.WaitFor("devices", "Status = 0 Off");
                int porch = s.Ref("Porch");
                // The interval defaults to 30. A value that is not a number is refused, while 1 is
                // saved and takes effect without a restart, as the power change then shows.
                Assert.Contains("pollinginterval (Polling Interval in seconds) = 30", s.Send($"config {porch}"));
                Assert.EndsWith("refused", s.Send($"configpost {porch} pollinginterval=often").Trim());
                Assert.Equal("saved", s.Send($"configpost {porch} pollinginterval=1").Trim());
                Assert.Contains("d0:73:d5:00:00:01###pollinginterval=1", s.Ini);
                bulbs.Bulbs[0].Power = 65535;
                s.WaitFor("devices", "Status = 1 On");
            }
        }

        [Fact]
        public void StatusAsksForDiscoveryUntilBulbsAreSavedAndGetDevicesListsThem()
        {
            using (var bulbs = new BulbServer(0))
            {
                // The first run's folder is kept and reused by the second run, with LIFX.ini
                // written between the two.
                string folder;
                using (var s = Start(bulbs.Port))
                {
                    folder = s.Folder;
                    // With no bulbs saved, the status links to the manage-devices page and
                    // GetDevices gives an empty JSON array.
                    s.WaitFor("status", "href='/LIFX/manage-devices.html'");
                    Assert.Equal("[]", s.Send("function GetDevices").Trim());
                }
                File.WriteAllText(Path.Combine(folder, "Config", "LIFX.ini"), (Porch + Hall + "bad###port=none\n").Replace("PORT", bulbs.Port.ToString()));
                using (var s = Start(bulbs.Port, null, folder))
                {
                    // At start the saved bulbs are loaded and the status turns Ok. The entry with
                    // port "none" is left out, and Porch gets HomeSeer reference 1.
                    string list = s.WaitFor("function GetDevices", "\"Label\":\"Hall\"");
                    Assert.Equal("Ok", s.Send("status").Trim());
                    Assert.Contains($"{{\"Label\":\"Porch\",\"Host\":\"127.0.0.1\",\"Port\":{bulbs.Port},\"MacAddress\":\"d0:73:d5:00:00:01\",\"ProductName\":\"LIFX+ A19\",\"HsDeviceRef\":1}}", list);
                    Assert.DoesNotContain("bad", list);
                    Assert.Equal(12, s.Send("devices").Trim().Split('\n').Length);
                }
            }
        }
    }
}
