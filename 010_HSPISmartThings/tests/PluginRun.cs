using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using SmartThingsCloud;

namespace HSPI_SmartThings.Tests
{
    /// <summary>
    /// The plug-in started from its Main in its own process, in a fresh folder whose INI file points
    /// it at a cloud stand-in of its own; commands are typed to the HS4 stand-in host.
    /// </summary>
    public class PluginRun : IDisposable
    {
        public readonly CloudServer Cloud;
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "st-" + Guid.NewGuid().ToString("N"));
        readonly Process _process;
        readonly StringBuilder _output = new StringBuilder();

        public PluginRun(string ini = "")
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Cloud = new CloudServer(port);
            Cloud.Start();

            string bin = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(Path.Combine(Folder, "Config"));
            Directory.CreateDirectory(Path.Combine(Folder, "html", "SmartThings"));
            foreach (var page in Directory.GetFiles(Path.Combine(bin, "..", "..", "..", "..", "html", "SmartThings")))
                File.Copy(page, Path.Combine(Folder, "html", "SmartThings", Path.GetFileName(page)));
            File.WriteAllText(Path.Combine(Folder, "Config", "SmartThings.ini"), "[SMARTTHINGS]\napiurl=" + Cloud.Url + "/v1\n" + ini);

            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "HSPI_SmartThings.exe") + "\"")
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

        /// <summary>Signs in on the stand-in and posts the token to the authorize page.</summary>
        public string Authorize() => Send("post authorize.html token=" + Cloud.IssueToken());

        /// <summary>The ref of a feature, by its name, from the host's device list.</summary>
        public int Ref(string feature) => int.Parse(Regex.Match(Send("devices"), @"(\d+) " + Regex.Escape(feature) + " =").Groups[1].Value);

        public string Ini => File.ReadAllText(Path.Combine(Folder, "Config", "SmartThings.ini"));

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
