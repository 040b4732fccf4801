using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using TuyaCloud;

namespace HSPI_Tuya.Tests
{
    /// <summary>
    /// The plug-in started from its Main in its own process, in a fresh folder, pointed by
    /// TUYA_API_URL at a cloud stand-in of its own; commands are typed to the HS4 stand-in host.
    /// </summary>
    public class PluginRun : IDisposable
    {
        public const string Lamp = "bf4f1d0c2e5a7e9b01light";
        public const string Plug = "bf9e8d7c6b5a4f3e02plug";
        public static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        public readonly TuyaCloudServer Cloud;
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "tuya-" + Guid.NewGuid().ToString("N"));
        readonly Process _process;
        readonly StringBuilder _output = new StringBuilder();

        /// <summary>"{token}" in the INI text becomes a token that the cloud stand-in issued, without its receive time.</summary>
        public PluginRun(string ini = "", string secret = "YOUR_CLIENT_SECRET")
        {
            Cloud = StartCloud(secret);
            MakeFolder(Folder, ini.Replace("{token}", Cloud.IssueToken().ToString(Newtonsoft.Json.Formatting.None)));
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, "HSPI_Tuya.exe") + "\"")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["TUYA_API_URL"] = Cloud.Url;
            _process = Process.Start(start);
            new Thread(() =>
            {
                int c;
                while ((c = _process.StandardOutput.Read()) >= 0)
                    lock (_output) _output.Append((char)c);
            }) { IsBackground = true }.Start();
            Send("");
        }

        public static TuyaCloudServer StartCloud(string secret)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var cloud = new TuyaCloudServer(port, secret, File.ReadAllText(Path.Combine(Bin, "devices.json")));
            cloud.Start();
            return cloud;
        }

        /// <summary>A HomeSeer folder: the plug-in's pages under html/Tuya and its INI file.</summary>
        public static void MakeFolder(string folder, string ini)
        {
            Directory.CreateDirectory(Path.Combine(folder, "Config"));
            Directory.CreateDirectory(Path.Combine(folder, "html", "Tuya"));
            foreach (var page in Directory.GetFiles(Path.Combine(Bin, "..", "..", "..", "..", "html", "Tuya")))
                File.Copy(page, Path.Combine(folder, "html", "Tuya", Path.GetFileName(page)));
            File.WriteAllText(Path.Combine(folder, "Config", "Tuya.ini"), ini);
        }

        /// <summary>Types one command and returns what came back up to the next prompt.</summary>
        public string Send(string line)
        {
            int from;
            lock (_output) from = _output.Length;
            if (line != "") _process.StandardInput.WriteLine(line);
            for (var end = DateTime.Now.AddSeconds(30); DateTime.Now < end; Thread.Sleep(20))
            {
                string text;
                lock (_output) text = _output.ToString(from, _output.Length - from);
                var prompt = Regex.Match(text, "(^|\n)> ");
                if (prompt.Success) return text.Substring(0, prompt.Index);
            }
            throw new TimeoutException("no prompt after " + line);
        }

        /// <summary>Types a command until its answer matches the pattern, for at most the given seconds.</summary>
        public Match WaitFor(string line, string pattern, int seconds = 10)
        {
            for (var end = DateTime.Now.AddSeconds(seconds); ; Thread.Sleep(200))
            {
                var m = Regex.Match(Send(line), pattern);
                if (m.Success || DateTime.Now > end) return m;
            }
        }

        /// <summary>Signs in with a code, as the sign-in page's redirect does, and imports the devices given.</summary>
        public void SignInAndImport(params string[] ids)
        {
            Send("post authorize.html code=login-code");
            Send("post manage-devices.html action=import_devices&" + string.Join("&", Array.ConvertAll(ids, id => id + "=on")));
        }

        /// <summary>The ref of a feature of a device, by their names, from the host's device list.</summary>
        public int Ref(string device, string feature) =>
            int.Parse(Regex.Match(Send("devices"), Regex.Escape(device) + @"(\r?\n  .*)*?\r?\n  (\d+) " + Regex.Escape(feature) + " =").Groups[2].Value);

        public string Ini => File.ReadAllText(Path.Combine(Folder, "Config", "Tuya.ini")).Replace("\r", "");

        public string CloudStatus(string id, string code) =>
            Cloud.FindDevice(id)["status"].First(s => (string)s["code"] == code)["value"].ToString();

        public void Dispose()
        {
            if (!_process.HasExited)
            {
                _process.StandardInput.WriteLine("quit");
                if (!_process.WaitForExit(5000)) _process.Kill();
            }
            Cloud.Dispose();
            Directory.Delete(Folder, true);
        }
    }
}
