using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using TuyaApi;
using TuyaCloud;
using Xunit;

namespace HSPI_Tuya.Tests
{
    /// <summary>
    /// The plug-in run (PluginSession) in a fresh folder, pointed by TUYA_API_URL at a cloud
    /// stand-in of its own.
    /// </summary>
    class PluginRun : PluginSession
    {
        /// <summary>
        /// Ids of two devices in devices.json, shown by the plug-in as Desk Lamp and Kettle Plug.
        /// </summary>
        public const string Lamp = "bf4f1d0c2e5a7e9b01light";
        public const string Plug = "bf9e8d7c6b5a4f3e02plug";
        public readonly TuyaCloudServer Cloud;

        /// <summary>"{token}" in the INI text becomes a token that the cloud stand-in issued, without its receive time.</summary>
        public PluginRun(string ini = "", string secret = "YOUR_CLIENT_SECRET") : this(StartCloud(secret), ini) { }

        /// <summary>
        /// The issued token is written as compact JSON, so it fits on one INI line.
        /// </summary>
        private PluginRun(TuyaCloudServer cloud, string ini)
            : base("Tuya", ini.Replace("{token}", cloud.IssueToken().ToString(Newtonsoft.Json.Formatting.None)), null, "TUYA_API_URL=" + cloud.Url)
        {
            Cloud = cloud;
        }

        public static TuyaCloudServer StartCloud(string secret)
        {
            var cloud = new TuyaCloudServer(FreePort(), secret, File.ReadAllText(Path.Combine(Bin, "devices.json")));
            cloud.Start();
            return cloud;
        }

        /// <summary>Signs in with a code, as the sign-in page's redirect does, and imports the devices given.</summary>
        public void SignInAndImport(params string[] ids)
        {
            Send("post authorize.html code=login-code");
            Send("post manage-devices.html action=import_devices&" + string.Join("&", Array.ConvertAll(ids, id => id + "=on")));
        }

        /// <summary>
        /// First throws if the device has no status entry with that code. ToString of a JSON
        /// boolean gives "True" or "False", and a string value comes back as its text.
        /// </summary>
        public string CloudStatus(string id, string code) =>
            Cloud.FindDevice(id)["status"].First(s => (string)s["code"] == code)["value"].ToString();

        public override void Dispose()
        {
            base.Dispose();
            Cloud.Dispose();
            Directory.Delete(Folder, true);
        }
    }

    public class PluginTests
    {
        const string Lamp = PluginRun.Lamp, Plug = PluginRun.Plug;

        [Fact]
        public void AuthorizeSavesTokenReadsDevicesAndRegistersPages()
        {
            using (var run = new PluginRun())
            {
                // Before sign-in the status links to the authorize page, and neither the manage
                // page nor the cloud-status-update page is registered.
                Assert.Contains("authorize.html", run.Send("status"));
                Assert.Contains("not registered", run.Send("page manage-devices.html"));
                Assert.Contains("unknown page", run.Send("post cloud-status-update.html {}"));

                var url = run.Send("post authorize.html region-select=0");
                Assert.StartsWith("authorization-url=" + run.Cloud.Url + "/login/open/tuya/login/v1/index.html?client_id=YOUR_CLIENT_ID&redirect_uri=http://127.0.0.1:80/Tuya/authorize.html&state=", url);
                Assert.Contains("&app_schema=tuyasmart", url);
                Assert.Contains("region=China", run.Ini);

                // Exchanging the code registers both pages and saves the token as JSON with a
                // 32-hex-digit access_token.
                Assert.Equal("ok", run.Send("post authorize.html code=login-code").Trim());
                Assert.StartsWith("Ok", run.Send("status"));
                Assert.Contains("{\"Id\":\"" + Lamp + "\",\"Name\":\"Desk Lamp\",\"IsSelected\":false}", run.Send("page manage-devices.html"));
                Assert.Matches("accesstoken=\\{\"access_token\":\"[0-9a-f]{32}\"", run.Ini);
                Assert.DoesNotContain("unknown page", run.Send("post cloud-status-update.html {}"));
            }
        }

        [Fact]
        public void RefusedSignInKeepsTheSetupState()
        {
            using (var run = new PluginRun(secret: "another secret"))
            {
                Assert.Contains("error while getting access token", run.Send("post authorize.html code=login-code"));
                Assert.Contains("authorize.html", run.Send("status"));
                Assert.DoesNotContain("accesstoken", run.Ini);
            }
        }

        [Fact]
        public void StoredExpiredTokenIsRefreshedAndDevicesReadAtStart()
        {
            // Starts signed in from the INI with the lamp selected; no sign-in is posted in this
            // test.
            using (var run = new PluginRun("[TUYA]\nregion=America\naccesstoken={token}\n[DEVICES]\nselected=" + Lamp + "\n"))
            {
                // The plug's name on the manage page shows that devices were read at start.
                run.WaitFor("page manage-devices.html", "\"Name\":\"Kettle Plug\"");
                Assert.Contains("\"Name\":\"Desk Lamp\",\"IsSelected\":true", run.Send("page manage-devices.html"));
                Assert.StartsWith("Ok", run.Send("status"));
                // the stored token has no receive time, so it was renewed and saved again
                var saved = Token.FromJson(Regex.Match(run.Ini, "accesstoken=(.*)").Groups[1].Value);
                Assert.NotEqual(0, saved.Timestamp);
                Assert.False(saved.IsExpired());

                // the region choice sets the schema, which drops the stored token; signing in again brings it back online
                run.Send("post authorize.html region-select=0");
                Assert.Contains("authorize.html", run.Send("status"));
                Assert.Equal("ok", run.Send("post authorize.html code=login-code").Trim());
                Assert.StartsWith("Ok", run.Send("status"));
            }
        }

        [Fact]
        public void ManagePageReadsAndImportsTheSelectedDevices()
        {
            using (var run = new PluginRun())
            {
                run.Send("post authorize.html code=login-code");
                Assert.Contains("Successfully read devices", run.Send("post manage-devices.html action=read_devices"));
                // Reading devices creates none; only import does.
                Assert.Equal("no devices", run.Send("devices").Trim());
                Assert.Contains("Successfully created", run.Send("post manage-devices.html action=import_devices&" + Plug + "=on"));

                var devices = run.Send("devices");
                // The plug becomes a root with State, Switch and Power features in that order. No
                // Countdown feature is made, and the unselected lamp is left out.
                Assert.Matches(@"\d+ Kettle Plug\s+\d+ State = 1 Online\s+\d+ Switch = 0 Off\s+\d+ Power = 0", devices);
                Assert.DoesNotContain("Countdown", devices);
                Assert.DoesNotContain("Desk Lamp", devices);
                Assert.Contains("[DEVICES]\nselected=" + Plug, run.Ini);
                Assert.Contains("\"Id\":\"" + Plug + "\",\"Name\":\"Kettle Plug\",\"IsSelected\":true", run.Send("page manage-devices.html"));
            }
        }

        [Fact]
        public void FeaturesControlTheDeviceThroughTheCloud()
        {
            using (var run = new PluginRun())
            {
                run.SignInAndImport(Lamp);
                // Brightness 50 is sent as 500 on the device's 0–1000 scale, while colour
                // temperature 300 goes through unchanged.
                run.Send("set " + run.Ref("Desk Lamp", "Switch") + " 1");
                run.Send("set " + run.Ref("Desk Lamp", "Colour Temperature") + " 300");
                run.Send("set " + run.Ref("Desk Lamp", "Brightness") + " 50");
                Assert.Equal("True", run.CloudStatus(Lamp, "switch_led"));
                Assert.Equal("300", run.CloudStatus(Lamp, "temp_value_v2"));
                Assert.Equal("500", run.CloudStatus(Lamp, "bright_value_v2"));

                // Mode 1 is colour. 00ff80 is hue 150° with full saturation and value, which the
                // device holds as s 1000 and v 1000.
                run.Send("set " + run.Ref("Desk Lamp", "Mode") + " 1");
                run.Send("setstring " + run.Ref("Desk Lamp", "Colour") + " 00ff80");
                Assert.Equal("colour", run.CloudStatus(Lamp, "work_mode"));
                Assert.Equal("{\"h\":150.0,\"s\":1000.0,\"v\":1000.0}", run.CloudStatus(Lamp, "colour_data_v2"));
                // in colour mode the brightness is the colour's V
                run.Send("set " + run.Ref("Desk Lamp", "Brightness") + " 75");
                // Only v changes, with 75% giving 750; bright_value_v2 keeps its earlier 500.
                Assert.Equal("{\"h\":150.0,\"s\":1000.0,\"v\":750.0}", run.CloudStatus(Lamp, "colour_data_v2"));
                Assert.Equal("500", run.CloudStatus(Lamp, "bright_value_v2"));
                Assert.Matches(@"Switch = 1 On\s+\d+ Mode = 1 Colour\s+\d+ Brightness = 75", run.Send("devices"));
            }
        }

        [Fact]
        public void PollingUpdatesStateAndStatusEveryInterval()
        {
            // poll_interval=1 sits under [GENERAL], and the settings page gives this interval in
            // minutes.
            using (var run = new PluginRun("[GENERAL]\npoll_interval=1\n"))
            {
                run.SignInAndImport(Plug);
                var plug = run.Cloud.FindDevice(Plug);
                plug["online"] = false;
                plug["status"][0]["value"] = true;
                Assert.DoesNotContain("Offline", run.Send("devices"));
                // The offline state and switch On arrive together in one listing.
                run.WaitFor("devices", @"State = 0 Offline\s+\d+ Switch = 1 On", 80);
            }
        }

        [Fact]
        public void CloudStatusPushUpdatesTheFeatures()
        {
            using (var run = new PluginRun())
            {
                run.SignInAndImport(Lamp);
                // A pushed status sets the features without polling: bright_value_v2 1000 shows as
                // Brightness 100, and the mode stays White.
                run.Send("post cloud-status-update.html {\"devId\":\"" + Lamp + "\",\"status\":[{\"code\":\"switch_led\",\"value\":true},{\"code\":\"bright_value_v2\",\"value\":1000}]}");
                Assert.Matches(@"Switch = 1 On\s+\d+ Mode = 0 White\s+\d+ Brightness = 100", run.Send("devices"));
                // A push for an id that is not imported is answered with a message naming the
                // missing mapping.
                Assert.Contains("Cannot find device mapping for device id = unknown", run.Send("post cloud-status-update.html {\"devId\":\"unknown\",\"status\":[]}"));
            }
        }

        [Fact]
        public void SettingsPagesAndDeviceConfigPage()
        {
            using (var run = new PluginRun())
            {
                run.SignInAndImport(Lamp);
                var settings = run.Send("settings");
                // Defaults before saving are poll interval 5 and log level Info.
                Assert.Contains("settings-general.pollinginterval (Polling Interval (in minutes)) = 5", settings);
                Assert.Contains("settings-logging.loglevel (Log Level) = Info", settings);
                // Both settings answer "saved", and the poll interval goes under [GENERAL] as
                // poll_interval.
                Assert.Equal("saved", run.Send("setting settings-general.pollinginterval 10").Trim());
                Assert.Equal("saved", run.Send("setting settings-logging.loglevel Debug").Trim());
                Assert.Contains("[GENERAL]\npoll_interval=10", run.Ini);
                Assert.Contains("loglevel=Debug", run.Ini);

                // The config page shows the device's data, among it its status codes and its local
                // key.
                var config = run.Send("config " + Regex.Match(run.Send("devices"), @"(\d+) Desk Lamp").Groups[1].Value);
                Assert.Contains("\"code\": \"bright_value_v2\"", config);
                Assert.Contains("\"local_key\": \"0123456789abcdef\"", config);
            }
        }
    }
}
