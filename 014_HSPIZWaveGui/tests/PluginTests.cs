/*
 * Tests of the Z-Wave GUI plug-in run through PluginSession. A session starts the plug-in in a new
 * folder with a given z-wave-gui.ini and sends it text commands such as status, settings, post,
 * function and config. PluginTests cover the plug-in on its own and a device config page built
 * directly on an in-process host. WithZWavePluginTests start a controller process on a free local
 * port and run the Z-Wave plug-in beside this one. Their constructor adds an Ethernet interface
 * that points at the controller and waits until it is ready. xUnit builds a new instance for each
 * test, so every test starts from that state.
 */
using System;
using System.Diagnostics;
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
        /// <summary>The plug-in in a new folder whose z-wave-gui.ini holds the settings, started with the arguments.</summary>
        internal static PluginSession Run(string settings = "", string arguments = "") =>
            PluginSession.Start("HSPI_ZWaveGui", "z-wave-gui", "[Settings]\n" + settings, arguments);

        [Fact]
        public void WithoutTheZWavePluginStatusIsCriticalAndPagesAreRefused()
        {
            using (var run = Run())
            {
                // With no Z-Wave plug-in given, status names the required version and page posts
                // are refused as unknown pages.
                Assert.Contains("Critical: This application requires the Z-Wave plugin version 3.0.6.0", run.Send("status"));
                Assert.Contains("Page add-device.html does not exist", run.Send("post add-device.html {\"request\":\"load-page\"}"));
            }
        }

        [Fact]
        public void SettingsPageShowsTheSavedTogglesAndSavesAChange()
        {
            // Only the legacy menu toggle is set; the device config page toggle is absent from the
            // INI and shows as off.
            using (var run = Run("zwg-show-legacy-menu=True\n"))
            {
                string page = run.Send("settings");
                Assert.Contains("no-interfaces-lbl", page);
                Assert.Contains("zwg-show-legacy-menu (Show Legacy Z-Wave Menu) = on", page);
                Assert.Contains("zwg-show-legacy-device-config-page (Show Legacy Z-Wave Device Config Page) = off", page);

                // Turning a toggle on writes True to the INI, and settings shows it as on
                // afterwards.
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
            // Saved values are keyed by node id, then by parameter number: node 19 has parameter 4
            // set to 1 and parameter 7 set to 3.
            File.WriteAllText(Path.Combine(folder, "Data", "Z-Wave", "parameter_values.json"), "{\"parm_nodes\":{\"19\":{\"parm_values\":{\"4\":1,\"7\":3}}}}");
            // The file sits under Data/Z-Wave of the current directory, so the test makes the new
            // folder current.
            Directory.SetCurrentDirectory(folder);
            var host = new HsHost(new HSPI());
            ZWaveDataService.UseDirectServices(host, true);
            var extra = new PlugExtraData();
            extra["manufacturer_id"] = "12";
            // The product id carries its own quotes, but the view ids below show it as 12340.
            extra["manufacturer_prod_id"] = "\"12340\"";
            extra["manufacturer_prod_type"] = "17479";
            extra["node_version_app"] = "5.2";
            extra["node_id"] = "19";
            extra["homeid"] = "34238211";
            int dimmer = host.CreateDevice(new NewDeviceData { Device = new HsDevice { Name = "Dimmer", Interface = "Z-Wave", PlugExtraData = extra } });
            int lamp = host.CreateDevice(new NewDeviceData { Device = new HsDevice { Name = "Lamp", Interface = "Hue" } });
            var configPage = new DeviceConfigPage(host);

            // In each view id the first and last fields are the parameter number, and the middle
            // ones are the device's manufacturer, product id and product type. Parameter 4's saved
            // value 1 shows as the label Reversed, and parameter 7's saved value 3 shows as the
            // number itself.
            Page page = Page.FromJsonString(configPage.GetJuiDeviceConfigPage(dimmer));
            Assert.Equal("Reversed", page.GetViewById("4-12-12340-17479-1-4").GetStringValue());
            Assert.Equal("3", page.GetViewById("7-12-12340-17479-1-7").GetStringValue());
            // The same parameter with 2 in the fifth field must not appear for this device's
            // firmware 5.2.
            Assert.False(page.ContainsViewWithId("7-12-12340-17479-2-7"));

            // A device whose interface is not Z-Wave gets an error view instead of parameters.
            Assert.Equal("Device is not a Z-Wave device", Page.FromJsonString(configPage.GetJuiDeviceConfigPage(lamp)).GetViewById("zwave-dev-config.error-message").Name);
            // Leaves the folder before deleting it.
            Directory.SetCurrentDirectory(Path.GetTempPath());
            Directory.Delete(folder, true);
        }
    }

    /// <summary>
    /// The jobs that reach part 013. Its plug-in runs beside this one (legacy=PATH), and the interface it gets
    /// through the add interface wizard is 013's controller stand-in on 127.0.0.1.
    /// </summary>
    public class WithZWavePluginTests : IDisposable
    {
        /// <summary>
        /// Goes five levels up from the test output, then into the named project's bin/Debug/net48
        /// build.
        /// </summary>
        static string Built(string part, string exe) => Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", part, "bin", "Debug", "net48", exe));
        readonly Process _controller;
        readonly PluginSession _run;
        readonly string _unique;

        public WithZWavePluginTests()
        {
            int port = PluginSession.FreePort();
            // The controller takes its port as its only argument; its standard input stays open so
            // tests can send it include and exclude commands.
            _controller = Process.Start(new ProcessStartInfo("mono", $"\"{Built("stubs/ZWaveController", "ZWaveController.exe")}\" {port}") { UseShellExecute = false, RedirectStandardInput = true });
            _run = PluginTests.Run("", "legacy=" + Built("013_HSPIZWave/src", "HSPI_ZWave.exe"));
            // as the README's start: 013 keeps its data beside 014's exe, 014 reads it in the folder it runs in
            Process.Start("ln", $"-s \"{Path.Combine(PluginSession.Bin, "Data")}\" \"{Path.Combine(_run.Folder, "Data")}\"").WaitForExit();
            Post("add-interface.html", "{\"request\":\"load-page\"}");
            // Model type 3 is d_ETHERNET in EInterfaceModel, so config1 and config2 are the
            // controller's address and port. The new interface's unique id comes back as the value
            // of the goto_start_step action.
            _unique = Regex.Match(Post("add-interface.html", $"{{\"request\":\"add\",\"model-type\":\"3\",\"name\":\"Stick\",\"config1\":\"127.0.0.1\",\"config2\":\"{port}\"}}"),
                "\"goto_start_step\",\"Selector\":\"\",\"Value\":\"([^\"]+)\"").Groups[1].Value;
            Assert.Contains("next_step", Post("add-interface.html", $"{{\"request\":\"start\",\"unique\":\"{_unique}\"}}"));
            // Restarting lets the Z-Wave plug-in start the new interface; the waits then hold
            // until it reports neither disabled nor in trouble.
            _run.Restart();
            _run.WaitFor("function GetInterfacesList", "\"Disabled\":false,\"Trouble\":false", 60);
            _run.WaitForOutput("FINISHED ....."); // 013 reads the controller's role just after it reports no trouble; an include started before fails
            Assert.Contains("using the Stick", Post("add-device.html", "{\"request\":\"load-page\"}"));
        }

        public void Dispose()
        {
            _run.Dispose();
            _controller.Kill();
        }

        string Post(string page, string json) => _run.Send($"post {page} {json}");

        /// <summary>Includes a dimmer through the add device wizard and returns its ref.</summary>
        string IncludeDimmer()
        {
            Assert.Contains("\"callback\"", Post("add-device.html", "{\"request\":\"start-include\"}"));
            // Polls until the page shows the include waiting for a device, then tells the
            // controller to include a dimmer.
            _run.WaitFor("post add-device.html {\"request\":\"get-include-status\"}", "Add to Network", 60);
            _controller.StandardInput.WriteLine("include dimmer");
            // 013's import after the add waits up to 60 s for each controller request (WaitForFinish), so a busy machine can take over a minute
            return Regex.Match(_run.WaitFor("post add-device.html {\"request\":\"get-include-status\"}", "SUCCEEDED adding device", 180), @"adding device (\d+)").Groups[1].Value;
        }

        [Fact]
        public void StatusIsOkAndTheSettingsReachTheZWavePlugin()
        {
            // Ok must end the status output on its own line, not merely appear somewhere in it.
            Assert.Matches(@"(^|\n)Ok\s*$", _run.Send("status"));
            Assert.Contains("saved", _run.Send("setting zwg-show-legacy-menu on"));
            Assert.Contains("saved", _run.Send("setting zwg-show-legacy-device-config-page on"));
            Assert.Contains("zwg-show-legacy-menu=True", _run.Ini);
            Assert.Contains("zwg-target-interface-index (Target Z-Wave Interface) = Stick", _run.Send("settings"));
            // Index 0 selects the first listed interface, and the INI stores that interface's
            // unique id rather than the index.
            Assert.Contains("saved", _run.Send("setting zwg-target-interface-index 0"));
            Assert.Contains("zwg-target-interface-unique=" + _unique, _run.Ini);
            Assert.True(_run.Quit()); // 013 is shut down too, so the process ends
        }

        [Fact]
        public void AddDeviceIncludesAndNamesADeviceAndRemoveDeviceExcludesIt()
        {
            string devRef = IncludeDimmer();
            // Naming the device returns the new name with the same ref in brackets.
            Assert.Contains("SUCCEEDED adding device Hall Dimmer (" + devRef + ")",
                Post("add-device.html", $"{{\"request\":\"config-device\",\"dev-ref\":\"{devRef}\",\"dev-name\":\"Hall Dimmer\",\"dev-loc1\":\"Hall\",\"dev-loc2\":\"Ground\"}}"));
            Assert.Contains("Hall Dimmer", _run.Send("function GetDeviceList"));

            Assert.Contains("\"callback\"", Post("remove-device.html", "{\"request\":\"start-exclude\"}"));
            _run.WaitFor("post remove-device.html {\"request\":\"get-exclude-status\"}", "Remove from Network", 60);
            // The controller is told to exclude, and the page is polled until the removal
            // succeeds.
            _controller.StandardInput.WriteLine("exclude 6");
            _run.WaitFor("post remove-device.html {\"request\":\"get-exclude-status\"}", "SUCCEEDED removing", 60);
        }

        [Fact]
        public void ManageInterfacesDisablesEnablesEditsAndDeletesTheInterface()
        {
            // 013 edits and deletes an interface only while it is disabled
            foreach (string request in new[] { "disable-interface", "enable-interface", "disable-interface" })
                Assert.DoesNotContain("\"error\"", Post("manage-interfaces.html", $"{{\"request\":\"{request}\",\"unique\":\"{_unique}\"}}"));
            Assert.DoesNotContain("\"error\"", Post("manage-interfaces.html", $"{{\"request\":\"edit-interface\",\"unique\":\"{_unique}\",\"name\":\"Renamed\"}}"));
            Assert.Contains("Renamed", _run.Send("function GetInterfacesList"));
            Assert.DoesNotContain("\"error\"", Post("manage-interfaces.html", $"{{\"request\":\"delete-interface\",\"unique\":\"{_unique}\"}}"));
            Assert.DoesNotContain(_unique, _run.Send("function GetInterfacesList"));
        }

        [Fact]
        public void AStoppedInterfaceStaysStoppedAfterARestart()
        {
            // The disabled state is saved, so after a restart the interface list still marks it
            // disabled.
            Assert.DoesNotContain("\"error\"", Post("manage-interfaces.html", $"{{\"request\":\"disable-interface\",\"unique\":\"{_unique}\"}}"));
            _run.Restart();
            _run.WaitForOutput("STARTUP COMPLETE");
            Assert.Contains("\"Disabled\":true", _run.Send("function GetInterfacesList"));
        }

        [Fact]
        public void RemoveOfADeviceThatAnswersStopsAfterTheTest()
        {
            string devRef = IncludeDimmer();
            // device-diag picks the function by number; here 2, run on a dimmer that answers, must
            // end at a step saying node removal stops.
            Assert.Contains("\"callback\"", Post("device-diag.html", $"{{\"request\":\"start-func\",\"device-diag\":\"2\",\"ref\":\"{devRef}\"}}"));
            Assert.Contains("Stopping node removal", _run.WaitFor($"post device-diag.html {{\"request\":\"get-func-status\",\"device-diag\":\"2\",\"ref\":\"{devRef}\"}}", "next_step", 60));
        }

        [Fact]
        public void DiagnosticsAndFirmwareUpdateStartAndAbort()
        {
            string devRef = IncludeDimmer();
            Assert.Contains("\"callback\"", Post("device-diag.html", $"{{\"request\":\"start-func\",\"device-diag\":\"1\",\"ref\":\"{devRef}\"}}"));
            Assert.Contains("\"response\":\"ok\"", Post("device-diag.html", $"{{\"request\":\"abort-func\",\"device-diag\":\"1\",\"ref\":\"{devRef}\"}}"));

            string upload = Path.Combine(_run.Folder, "upload.tmp");
            // A one-line firmware file is written into the plug-in folder and posted as form data
            // naming that temporary file, the way an upload arrives.
            File.WriteAllText(upload, ":00000001FF\n");
            Post("update-device-firmware.html", "qqfile=device.hex&FirmwareFileUpload_Temp_File=" + Uri.EscapeDataString(upload));
            _run.Send("status"); // HomeSeer asks for the status between the upload and the check
            // The check names the uploaded file and must move the wizard to its next step before
            // the update can start.
            Assert.Contains("next_step", Post("update-device-firmware.html", $"{{\"request\":\"check-firmware-file\",\"ref\":\"{devRef}\",\"firmware-file-name\":\"device.hex\"}}"));
            Post("update-device-firmware.html", $"{{\"request\":\"start-firmware-update\",\"ref\":\"{devRef}\"}}");
            Assert.Contains("\"response\":\"ok\"", Post("update-device-firmware.html", $"{{\"request\":\"abort-firmware-update\",\"ref\":\"{devRef}\"}}"));
        }

        [Fact]
        public void AdvancedFunctionsBackUpRestoreAndRunAControllerFunction()
        {
            // The suggested backup file name is read from the value set on #backup-input.
            string name = Regex.Match(Post("adv-controller-functions.html", "{\"request\":\"get-backup-file-name\"}"), "#backup-input\",\"Value\":\"([^\"]+)\"").Groups[1].Value;
            Assert.Contains("\"callback\"", Post("adv-controller-functions.html", $"{{\"request\":\"start-backup\",\"file-name\":\"{name}\"}}"));
            _run.WaitFor("post adv-controller-functions.html {\"request\":\"get-func-status\"}", "f-step-summary-txt", 60);
            Assert.Contains(name, Post("adv-controller-functions.html", "{\"request\":\"get-restore-files\"}"));
            IncludeDimmer(); // 013 optimizes only when there are devices; without any its wait runs to the deadline
            Assert.Contains("\"callback\"", Post("adv-controller-functions.html", "{\"request\":\"start-func\",\"controller-func\":\"optimize\"}"));
            _run.WaitFor("post adv-controller-functions.html {\"request\":\"get-func-status\"}", "f-step-summary-txt", 60);
        }

        [Fact]
        public void ConfigPageOfAZWaveDeviceSendsAChangedParameterToTheZWavePlugin()
        {
            string devRef = IncludeDimmer();
            string page = _run.Send("config " + devRef);
            Assert.Contains("parm_GENERIC", page);
            Assert.Contains("1-99-12340-18765-1-1 (Sensor Timeout)", page); // the Jasco 26933's own view
            int value = new Random().Next(1, 100);
            // parm_GENERIC, value_GENERIC and size_GENERIC set parameter 5 to the random value in
            // one byte; Random.Next(1, 100) gives a value from 1 to 99.
            Assert.Contains("saved", _run.Send($"configpost {devRef} parm_GENERIC=5&value_GENERIC={value}&size_GENERIC=1"));
            // The saved value appears in the Z-Wave plug-in's parameter file, reached through the
            // Data link.
            Assert.Contains($"\"5\":{value}", File.ReadAllText(Path.Combine(_run.Folder, "Data", "Z-Wave", "parameter_values.json")));
            // The model's own view for parameter 11 is set directly by its view id.
            Assert.Contains("saved", _run.Send($"configpost {devRef} 11-99-12340-18765-1-11={value}"));
            // The value must still show after the plug-ins restart and the interface is ready
            // again.
            _run.Restart();
            _run.WaitFor("function GetInterfacesList", "\"Disabled\":false,\"Trouble\":false", 60);
            _run.WaitForOutput("FINISHED ....."); // until then 013 answers that the node's interface is not fully initialized
            Assert.Contains($"11-99-12340-18765-1-11 (Dimming steps/levels with ALL ON/OFF (1-99)) = {value}", _run.Send("config " + devRef));
        }
    }
}
