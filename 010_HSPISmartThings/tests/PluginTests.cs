using System.Text.RegularExpressions;
using Xunit;

namespace HSPI_SmartThings.Tests
{
    public class PluginTests
    {
        [Fact]
        public void AuthorizeReadsDataRegistersManagePageAndTurnsStatusOk()
        {
            using (var run = new PluginRun())
            {
                Assert.Contains("authorize.html", run.Send("status"));
                Assert.Contains("error while initializing", run.Send("post authorize.html token=wrong"));
                Assert.Contains("not registered", run.Send("page manage-devices-scenes.html"));

                Assert.Contains("successfully connected", run.Authorize());
                Assert.StartsWith("Ok", run.Send("status"));
                Assert.Contains("\"Name\":\"Living Room Lamp\"", run.Send("page manage-devices-scenes.html"));
                Assert.Matches("accesstoken=[0-9a-f-]{36}", run.Ini);
            }
        }

        [Fact]
        public void ManagePageReadsAndImportsDevicesAndScenes()
        {
            using (var run = new PluginRun())
            {
                run.Authorize();
                Assert.Contains("Successfully read devices", run.Send("post manage-devices-scenes.html action=read_devices"));
                Assert.Contains("Successfully created", run.Send("post manage-devices-scenes.html action=import_devices&lamp-1=on&motion-1=on"));
                Assert.Contains("Successfully read scenes", run.Send("post manage-devices-scenes.html action=read_scenes"));
                Assert.Contains("Successfully created", run.Send("post manage-devices-scenes.html action=import_scenes&scene-movie=on"));

                var devices = run.Send("devices");
                Assert.Matches(@"\d+ Living Room Lamp\s+\d+ Switch =.*\s+\d+ Switch Level =.*\s+\d+ Color Control =", devices);
                Assert.Matches(@"\d+ Hall Motion\s+\d+ Motion Sensor =.*\s+\d+ Battery =", devices);
                Assert.Matches(@"\d+ Movie Time\s+\d+ Scene Control =", devices);
                Assert.DoesNotContain("Thermostat", devices);
                Assert.Contains("[DEVICES]\nselected=lamp-1,motion-1", run.Ini.Replace("\r", ""));
                Assert.Contains("[SCENES]\nselected=scene-movie", run.Ini.Replace("\r", ""));
            }
        }

        [Fact]
        public void FeaturesAndScenesControlTheCloudDevices()
        {
            using (var run = new PluginRun())
            {
                run.Authorize();
                run.Send("post manage-devices-scenes.html action=import_devices&lamp-1=on&thermostat-1=on");
                run.Send("post manage-devices-scenes.html action=import_scenes&scene-goodnight=on");

                run.Send("set " + run.Ref("Switch") + " 1");
                run.Send("set " + run.Ref("Switch Level") + " 42.7");
                run.Send("set " + run.Ref("Thermostat Mode") + " 1");
                run.Send("set " + run.Ref("Heating Setpoint") + " 65.5");
                run.Send("set " + run.Ref("Cooling Setpoint") + " 78");
                run.Send("setstring " + run.Ref("Color Control") + " 00ff80");
                var lamp = run.Cloud.Status("lamp-1")["main"];
                Assert.Equal("on", (string)lamp["switch"]["switch"]["value"]);
                Assert.Equal(42, (int)lamp["switchLevel"]["level"]["value"]);
                Assert.Equal(42, (int)lamp["colorControl"]["hue"]["value"]);
                Assert.Equal(100, (int)lamp["colorControl"]["saturation"]["value"]);
                var thermostat = run.Cloud.Status("thermostat-1")["main"];
                Assert.Equal("cool", (string)thermostat["thermostatMode"]["thermostatMode"]["value"]);
                Assert.Equal(65.5, (double)thermostat["thermostat"]["heatingSetpoint"]["value"]);
                Assert.Equal(78, (double)thermostat["thermostat"]["coolingSetpoint"]["value"]);

                run.Send("set " + run.Ref("Scene Control") + " 1");
                Assert.Equal("off", (string)run.Cloud.Status("lamp-1")["main"]["switch"]["switch"]["value"]);
                Assert.Equal(62, (double)run.Cloud.Status("thermostat-1")["main"]["thermostat"]["heatingSetpoint"]["value"]);
            }
        }

        [Fact]
        public void PollingBringsCloudChangesBackAsFeatureValues()
        {
            using (var run = new PluginRun("[DEVICES]\nmotion-1###pollinginterval=1\n"))
            {
                run.Authorize();
                run.Send("post manage-devices-scenes.html action=import_devices&lamp-1=on&motion-1=on&thermostat-1=on");
                Assert.True(run.WaitFor("devices", @"Heating Setpoint = 68 [\s\S]*Temperature Measurement = 70\.5 [\s\S]*Battery = 90 ").Success);

                run.Cloud.SetAttribute("motion-1", "main", "motionSensor", "motion", "active");
                Assert.True(run.WaitFor("devices", @"Motion Sensor = 1 ").Success);

                // after a command the device is read again at once, not at its 120 s interval
                run.Cloud.SetAttribute("lamp-1", "main", "switchLevel", "level", 30);
                run.Send("set " + run.Ref("Switch") + " 1");
                Assert.Matches(@"Switch = 1 [\s\S]*Switch Level = 30 ", run.Send("devices"));
            }
        }

        [Fact]
        public void DeviceConfigPageShowsTheDeviceAndSavesItsPollingInterval()
        {
            using (var run = new PluginRun())
            {
                run.Authorize();
                run.Send("post manage-devices-scenes.html action=import_devices&lamp-1=on");
                int lamp = int.Parse(Regex.Match(run.Send("devices"), @"(\d+) Living Room Lamp").Groups[1].Value);
                var page = run.Send("config " + lamp);
                Assert.Contains("lamp-1", page);
                Assert.Contains("120", page);

                run.Send("configpost " + lamp + " pollinginterval=15");
                Assert.Contains("lamp-1###pollinginterval=15", run.Ini);
                Assert.Contains("15", run.Send("config " + lamp));
            }
        }

        [Fact]
        public void LoggingSettingsPageSavesTheLevels()
        {
            using (var run = new PluginRun())
            {
                Assert.Contains("settings-logging.maxfilesize", run.Send("settings"));
                run.Send("setting settings-logging.loglevel 1");
                run.Send("setting settings-logging.maxfilesize 500");
                run.Send("setting settings-logging.maxarchivefiles 4");
                Assert.Contains("loglevel=Debug", run.Ini);
                Assert.DoesNotContain("maxfilesize=500", run.Ini);
                Assert.Contains("maxarchivefiles=4", run.Ini);
            }
        }
    }
}
