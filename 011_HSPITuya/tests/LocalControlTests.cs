using System;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using HomeSeer.PluginSdk;
using Newtonsoft.Json.Linq;
using TuyaDevice;
using Xunit;

namespace HSPI_Tuya.Tests
{
    /// <summary>
    /// The plug-in started from its Main in an application domain of the test's process, so that
    /// the test can give a device its LAN address (Controller.SetDeviceLocalIp, which nothing in
    /// the plug-in calls yet); host commands are handed to the domain one at a time.
    /// </summary>
    public class LocalControlTests
    {
        class NoInput : TextReader
        {
            public override string ReadLine()
            {
                Thread.Sleep(Timeout.Infinite);
                return null;
            }
        }

        static void Prepare()
        {
            Console.SetIn(new NoInput());
            Console.SetOut(TextWriter.Null);
        }

        /// <summary>In the plug-in's domain: runs the command in "command" and leaves the answer in "answer".</summary>
        static void Execute()
        {
            var domain = AppDomain.CurrentDomain;
            var plugin = (HSPI)typeof(HSPI).Assembly.GetType("HSPI_Tuya.Program").GetField("_plugin", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            var line = (string)domain.GetData("command");
            if (line.StartsWith("localip "))
            {
                var controller = typeof(HSPI).Assembly.GetType("HSPI_Tuya.Controller");
                var args = line.Split(' ');
                controller.GetMethod("SetDeviceLocalIp").Invoke(controller.GetMethod("GetInstance").Invoke(null, null), new object[] { args[1], args[2] });
                domain.SetData("answer", "");
            }
            else
            {
                domain.SetData("answer", ((HsHost)plugin.HomeSeerSystem).Execute(line));
            }
        }

        static string Send(AppDomain domain, string line)
        {
            domain.SetData("command", line);
            domain.DoCallBack(Execute);
            return (string)domain.GetData("answer");
        }

        [Fact]
        public void DeviceWithAnAddressIsControlledOnTheLanAndFallsBackToTheCloud()
        {
            string folder = Path.Combine(Path.GetTempPath(), "tuya-" + Guid.NewGuid().ToString("N"));
            PluginRun.MakeFolder(folder, "");
            Directory.SetCurrentDirectory(folder);
            var cloud = PluginRun.StartCloud("YOUR_CLIENT_SECRET");
            Environment.SetEnvironmentVariable("TUYA_API_URL", cloud.Url);
            var lanDevices = JArray.Parse(File.ReadAllText(Path.Combine(PluginRun.Bin, "devices.json")));
            var lan = new TuyaDeviceServer(lanDevices);
            lan.Start();

            var domain = AppDomain.CreateDomain("plug-in", null, new AppDomainSetup { ApplicationBase = PluginRun.Bin });
            domain.DoCallBack(Prepare);
            new Thread(() => domain.ExecuteAssembly(Path.Combine(PluginRun.Bin, "HSPI_Tuya.exe"))) { IsBackground = true }.Start();
            string answer = "";
            for (var end = DateTime.Now.AddSeconds(10); answer != "ok" && DateTime.Now < end; Thread.Sleep(100))
            {
                try { answer = Send(domain, "post authorize.html code=login-code").Trim(); } catch (Exception) { }
            }
            Send(domain, "post manage-devices.html action=import_devices&" + PluginRun.Lamp + "=on");
            int switchRef = int.Parse(Regex.Match(Send(domain, "devices"), @"(\d+) Switch =").Groups[1].Value);
            Send(domain, "localip " + PluginRun.Lamp + " 127.0.0.1");

            Send(domain, "set " + switchRef + " 1");
            Assert.True((bool)lanDevices[0]["status"][0]["value"]);
            Assert.False((bool)cloud.FindDevice(PluginRun.Lamp)["status"][0]["value"]);
            Assert.Contains("Switch = 1 On", Send(domain, "devices"));

            // with the device unreachable the command goes through the cloud
            lan.Dispose();
            Send(domain, "set " + switchRef + " 1");
            Assert.True((bool)cloud.FindDevice(PluginRun.Lamp)["status"][0]["value"]);
            cloud.Dispose();
        }
    }
}
