using System;
using System.IO;
using System.Text.RegularExpressions;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HSPI_ZWaveGui.Model.Data;
using Xunit;

namespace HSPI_ZWaveGui.Tests
{
    public class PluginTests
    {
        [Fact]
        public void WithoutTheZWavePluginStatusIsCriticalAndPagesAreRefused()
        {
            using (var run = new PluginRun())
            {
                Assert.Contains("Critical: This application requires the Z-Wave plugin version 3.0.6.0", run.Send("status"));
                Assert.Contains("Page add-device.html does not exist", run.Send("post add-device.html {\"request\":\"load-page\"}"));
            }
        }

        [Fact]
        public void SettingsPageShowsTheSavedTogglesAndSavesAChange()
        {
            using (var run = new PluginRun("zwg-show-legacy-menu=True\n"))
            {
                string page = run.Send("settings");
                Assert.Contains("no-interfaces-lbl", page);
                Assert.Contains("zwg-show-legacy-menu (Show Legacy Z-Wave Menu) = on", page);
                Assert.Contains("zwg-show-legacy-device-config-page (Show Legacy Z-Wave Device Config Page) = off", page);

                Assert.Contains("saved", run.Send("setting zwg-show-legacy-device-config-page on"));
                Assert.Contains("zwg-show-legacy-device-config-page=True", run.Ini);
                Assert.Contains("zwg-show-legacy-device-config-page (Show Legacy Z-Wave Device Config Page) = on", run.Send("settings"));
            }
        }

        [Fact]
        public void ConfigPageOfAZWaveDeviceShowsItsModelsParametersForItsFirmwareWithSavedValues()
        {
            string folder = Path.Combine(Path.GetTempPath(), "zwg-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(folder, "Data", "Z-Wave"));
            File.WriteAllText(Path.Combine(folder, "Data", "Z-Wave", "parameter_values.json"), "{\"parm_nodes\":{\"19\":{\"parm_values\":{\"4\":1,\"7\":3}}}}");
            Directory.SetCurrentDirectory(folder);
            var host = new HsHost(new HSPI());
            ZWaveDataService.UseDirectServices(host, true);
            var extra = new PlugExtraData();
            extra["manufacturer_id"] = "12";
            extra["manufacturer_prod_id"] = "\"12340\"";
            extra["manufacturer_prod_type"] = "17479";
            extra["node_version_app"] = "5.2";
            extra["node_id"] = "19";
            extra["homeid"] = "34238211";
            int dimmer = host.CreateDevice(new NewDeviceData { Device = new HsDevice { Name = "Dimmer", Interface = "Z-Wave", PlugExtraData = extra } });
            int lamp = host.CreateDevice(new NewDeviceData { Device = new HsDevice { Name = "Lamp", Interface = "Hue" } });
            var configPage = new DeviceConfigPage(host);

            Page page = Page.FromJsonString(configPage.GetJuiDeviceConfigPage(dimmer));
            Assert.Equal("Reversed", page.GetViewById("4-12-12340-17479-1-4").GetStringValue());
            Assert.Equal("3", page.GetViewById("7-12-12340-17479-1-7").GetStringValue());
            Assert.False(page.ContainsViewWithId("7-12-12340-17479-2-7"));

            Assert.Equal("Device is not a Z-Wave device", Page.FromJsonString(configPage.GetJuiDeviceConfigPage(lamp)).GetViewById("zwave-dev-config.error-message").Name);
            Directory.SetCurrentDirectory(Path.GetTempPath());
            Directory.Delete(folder, true);
        }
    }

    /// <summary>
    /// The jobs that reach part 013. Its plug-in runs beside this one (legacy=PATH) and its interface on 013's
    /// controller stand-in.
    /// </summary>
    public class WithZWavePluginTests
    {
        const string Skip = "needs part 013 (HSPI_ZWave.exe) built, with an assembly version of 3.0.6.0 or later and an interface on its controller stand-in; 013 does not compile yet";
        static readonly string ZWave = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..",
            "013_HSPIZWave", "src", "bin", "Debug", "net48", "HSPI_ZWave.exe"));

        static PluginRun Run(string ini = "") => new PluginRun(ini, "legacy=" + ZWave);

        static string Post(PluginRun run, string page, string json) => run.Send($"post {page} {json}");

        [Fact(Skip = Skip)]
        public void StatusIsOkAndTheSettingsReachTheZWavePlugin()
        {
            using (var run = Run())
            {
                Assert.Matches(@"(^|\n)Ok\s*$", run.Send("status"));
                Assert.Matches(@"zwg-target-interface-index \(Target Z-Wave Interface\) = \S", run.Send("settings"));
                Assert.Contains("saved", run.Send("setting zwg-target-interface-index 0"));
                Assert.Matches("zwg-target-interface-unique=.+", run.Ini);
                Assert.Contains("saved", run.Send("setting zwg-show-legacy-menu on"));
                Assert.Contains("saved", run.Send("setting zwg-show-legacy-device-config-page on"));
                Assert.Contains("zwg-show-legacy-menu=True", run.Ini);
            }
        }

        [Fact(Skip = Skip)]
        public void AddAndRemoveDeviceWizardsStartPollAndAbort()
        {
            using (var run = Run())
            {
                Assert.Contains("#step1-intro-text", Post(run, "add-device.html", "{\"request\":\"load-page\"}"));
                Assert.Contains("\"Action\":\"callback\"", Post(run, "add-device.html", "{\"request\":\"start-include\"}"));
                Assert.Contains("include-log", Post(run, "add-device.html", "{\"request\":\"get-include-status\"}"));
                Assert.Contains("\"response\":\"ok\"", Post(run, "add-device.html", "{\"request\":\"abort-include\"}"));
                Assert.Contains("\"Action\":\"callback\"", Post(run, "remove-device.html", "{\"request\":\"start-exclude\"}"));
                Assert.Contains("\"response\":\"ok\"", Post(run, "remove-device.html", "{\"request\":\"abort-exclude\"}"));
            }
        }

        [Fact(Skip = Skip)]
        public void AddInterfaceThenDisableEnableEditAndDeleteIt()
        {
            using (var run = Run())
            {
                Assert.Contains("step2-interface-model-sl", Post(run, "add-interface.html", "{\"request\":\"load-page\"}"));
                Assert.Contains("step3-config-option1", Post(run, "add-interface.html", "{\"request\":\"get-config-options\",\"model-type\":\"3\"}"));
                string added = Post(run, "add-interface.html", "{\"request\":\"add\",\"model-type\":\"3\",\"name\":\"Second\",\"config1\":\"127.0.0.1\",\"config2\":\"4999\"}");
                string unique = Regex.Match(added, "\"goto_start_step\",\"Selector\":\"\",\"Value\":\"([^\"]+)\"").Groups[1].Value;
                Assert.NotEqual("", unique);
                Assert.DoesNotContain("\"error\"", Post(run, "manage-interfaces.html", $"{{\"request\":\"disable-interface\",\"unique\":\"{unique}\"}}"));
                Assert.DoesNotContain("\"error\"", Post(run, "manage-interfaces.html", $"{{\"request\":\"enable-interface\",\"unique\":\"{unique}\"}}"));
                Assert.DoesNotContain("\"error\"", Post(run, "manage-interfaces.html", $"{{\"request\":\"edit-interface\",\"unique\":\"{unique}\",\"name\":\"Renamed\",\"ipaddress\":\"127.0.0.1\",\"port\":\"4999\"}}"));
                Assert.Contains("Renamed", run.Send("function GetInterfacesList"));
                Assert.DoesNotContain("\"error\"", Post(run, "manage-interfaces.html", $"{{\"request\":\"delete-interface\",\"unique\":\"{unique}\"}}"));
                Assert.DoesNotContain(unique, run.Send("function GetInterfacesList"));
            }
        }

        [Fact(Skip = Skip)]
        public void DiagnosticsAndFirmwareUpdateStartAndAbort()
        {
            using (var run = Run())
            {
                string firmware = Path.Combine(run.Folder, "upload.tmp");
                File.WriteAllText(firmware, ":00000001FF\n");
                Assert.Equal("", Post(run, "update-device-firmware.html", $"qqfile=device.hex&FirmwareFileUpload_Temp_File={Uri.EscapeDataString(firmware)}").Trim());
                Assert.Contains("next_step", Post(run, "update-device-firmware.html", "{\"request\":\"check-firmware-file\",\"firmware-file-name\":\"device.hex\"}"));
                Post(run, "update-device-firmware.html", "{\"request\":\"start-firmware-update\",\"ref\":\"1\"}");
                Assert.Contains("\"response\":\"ok\"", Post(run, "update-device-firmware.html", "{\"request\":\"abort-firmware-update\",\"ref\":\"1\"}"));
                Post(run, "device-diag.html", "{\"request\":\"start-func\",\"device-diag\":\"1\",\"ref\":\"1\"}");
                Assert.Contains("\"response\":\"ok\"", Post(run, "device-diag.html", "{\"request\":\"abort-func\",\"device-diag\":\"1\",\"ref\":\"1\"}"));
            }
        }

        [Fact(Skip = Skip)]
        public void AdvancedFunctionsBackUpRestoreAndRunAControllerFunction()
        {
            using (var run = Run())
            {
                Assert.Contains("#backup-input", Post(run, "adv-controller-functions.html", "{\"request\":\"get-backup-file-name\"}"));
                Assert.Contains("\"Action\":\"callback\"", Post(run, "adv-controller-functions.html", "{\"request\":\"start-backup\",\"file-name\":\"test-backup\"}"));
                Assert.Contains("test-backup", Post(run, "adv-controller-functions.html", "{\"request\":\"get-restore-files\"}"));
                Assert.Contains("\"Action\":\"callback\"", Post(run, "adv-controller-functions.html", "{\"request\":\"start-func\",\"controller-func\":\"optimize\"}"));
                Assert.Contains("function-log", Post(run, "adv-controller-functions.html", "{\"request\":\"get-func-status\"}"));
            }
        }

        [Fact(Skip = Skip)]
        public void ConfigPageOfAZWaveDeviceSendsAChangedParameterToTheZWavePlugin()
        {
            using (var run = Run())
            {
                string devRef = Regex.Match(run.Send("function GetDeviceList"), "\"ref\":\"(\\d+)\"").Groups[1].Value;
                Assert.Contains("parm_GENERIC", run.Send("config " + devRef));
                Assert.Contains("saved", run.Send($"configpost {devRef} parm_GENERIC=5&value_GENERIC=10&size_GENERIC=1"));
            }
        }
    }
}
