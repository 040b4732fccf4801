using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace HSPI_ZWaveGui.Tests
{
    /// <summary>
    /// The plug-in started from its Main in its own process, in a fresh folder, with the given arguments
    /// (legacy=PATH runs that HS3 plug-in beside it); commands are typed to the HS4 stand-in host.
    /// </summary>
    public class PluginRun : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "zwg-" + Guid.NewGuid().ToString("N"));
        readonly string _args;
        Process _process;
        readonly StringBuilder _output = new StringBuilder();

        public PluginRun(string ini = "", string args = "")
        {
            Directory.CreateDirectory(Path.Combine(Folder, "Config"));
            File.WriteAllText(Path.Combine(Folder, "Config", "z-wave-gui.ini"), "[Settings]\n" + ini);
            _args = args;
            Start();
        }

        void Start()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HSPI_ZWaveGui.exe");
            var start = new ProcessStartInfo("mono", $"\"{exe}\" {_args}")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process process = _process = Process.Start(start);
            new Thread(() =>
            {
                int c;
                while ((c = process.StandardOutput.Read()) >= 0)
                    lock (_output) _output.Append((char)c);
            }) { IsBackground = true }.Start();
            Send("", 120);
        }

        /// <summary>Quits the plug-in and starts it again in the same folder, as a user restarts it.</summary>
        public void Restart()
        {
            Stop();
            Start();
        }

        void Stop()
        {
            if (_process.HasExited) return;
            _process.StandardInput.WriteLine("quit");
            if (!_process.WaitForExit(10000)) _process.Kill();
        }

        /// <summary>Types one command and returns what came back up to the next prompt.</summary>
        public string Send(string line, int seconds = 60)
        {
            int from;
            lock (_output) from = _output.Length;
            if (line != "") _process.StandardInput.WriteLine(line);
            for (var end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(20))
            {
                string text;
                lock (_output) text = _output.ToString(from, _output.Length - from);
                var prompt = Regex.Match(text, "(^|\n)> ");
                if (prompt.Success) return text.Substring(0, prompt.Index);
            }
            throw new TimeoutException("no prompt after " + line);
        }

        public string Ini => File.ReadAllText(Path.Combine(Folder, "Config", "z-wave-gui.ini"));

        public void Dispose()
        {
            Stop();
            Directory.Delete(Folder, true);
        }
    }
}
