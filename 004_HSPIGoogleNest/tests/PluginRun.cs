using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using GoogleNestCloud;

namespace HSPI_GoogleNest.Tests
{
    /// <summary>
    /// The plug-in started from its Main in its own process, in a fresh folder whose INI file points
    /// it at a Nest cloud stand-in of its own; commands are typed to the HS4 stand-in host.
    /// </summary>
    public class PluginRun : IDisposable
    {
        public readonly CloudServer Cloud;
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "nest-" + Guid.NewGuid().ToString("N"));
        readonly Process _process;
        readonly StringBuilder _output = new StringBuilder();

        public PluginRun(bool fahrenheit = true)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Cloud = new CloudServer(port);
            Cloud.Start();

            string bin = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(Path.Combine(Folder, "Config"));
            Directory.CreateDirectory(Path.Combine(Folder, "html", "GoogleNest"));
            File.Copy(Path.Combine(bin, "..", "..", "..", "..", "html", "GoogleNest", "authorize.html"), Path.Combine(Folder, "html", "GoogleNest", "authorize.html"));
            File.WriteAllText(Path.Combine(Folder, "Config", "GoogleNest.ini"), "[GOOGLE_NEST]\napi_url=" + Cloud.Url + "/\ntoken_url=" + Cloud.Url + "/token\n");
            File.WriteAllText(Path.Combine(Folder, "Config", "settings.ini"), "[Settings]\ngGlobalTempScaleF=" + fahrenheit + "\n");

            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "HSPI_GoogleNest.exe") + "\"")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            _process = Process.Start(start);
            new Thread(() =>
            {
                int c;
                while ((c = _process.StandardOutput.Read()) >= 0)
                    lock (_output) _output.Append((char)c);
            }) { IsBackground = true }.Start();
            Send("");
        }

        /// <summary>Everything the host printed so far.</summary>
        public string Output
        {
            get { lock (_output) return _output.ToString(); }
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

        /// <summary>Types a command until its answer matches the pattern, for at most 10 s.</summary>
        public Match WaitFor(string line, string pattern)
        {
            for (var end = DateTime.Now.AddSeconds(10); ; Thread.Sleep(200))
            {
                var m = Regex.Match(Send(line), pattern);
                if (m.Success || DateTime.Now > end) return m;
            }
        }

        /// <summary>Waits until the cloud stand-in's trait field has the value, for at most 10 s.</summary>
        public string WaitForTrait(string device, string trait, string field, string value)
        {
            string current = null;
            for (var end = DateTime.Now.AddSeconds(10); DateTime.Now < end && current != value; Thread.Sleep(100))
                current = (string)Cloud.Trait(device, trait)[field];
            return current;
        }

        /// <summary>Signs in on the stand-in and posts the code to the authorize page.</summary>
        public string Authorize(string code = null) =>
            Send("post authorize.html {\"action\":\"authorize\",\"code\":\"" + (code ?? Cloud.IssueCode()) + "\"}");

        /// <summary>The ref of a device's feature, by their names, from the host's device list.</summary>
        public int Ref(string device, string feature) =>
            int.Parse(Regex.Match(Send("devices"), @"\d+ " + device + @"\s+(?:\d+ .*\s+)*?(\d+) " + Regex.Escape(feature) + " =").Groups[1].Value);

        public string Ini => File.ReadAllText(Path.Combine(Folder, "Config", "GoogleNest.ini"));

        public void Dispose()
        {
            if (!_process.HasExited)
            {
                _process.StandardInput.WriteLine("quit");
                if (!_process.WaitForExit(5000)) _process.Kill();
            }
            Cloud.Stop();
            Directory.Delete(Folder, true);
        }
    }
}
