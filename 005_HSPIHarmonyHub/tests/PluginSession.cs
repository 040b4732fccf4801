using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace HarmonyHub.Tests
{
    /// <summary>
    /// Runs the plug-in program (Program.Main on the stand-in host) in its own process, in a
    /// folder of its own (Config/, html/), and types host commands into it.
    /// </summary>
    sealed class PluginSession : IDisposable
    {
        private readonly Process _process;
        private readonly StringBuilder _output = new StringBuilder();
        public string Folder { get; }

        public PluginSession(string folder = null)
        {
            Folder = folder ?? Path.Combine(Path.GetTempPath(), "hsharmony-" + Guid.NewGuid().ToString("N"));
            string pages = Path.Combine(Folder, "html", "HarmonyHub");
            Directory.CreateDirectory(Path.Combine(pages, "images", "status"));
            foreach (string f in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "html", "HarmonyHub")))
                File.Copy(f, Path.Combine(pages, Path.GetFileName(f)), true);
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HSPI_HarmonyHub.exe") + "\"")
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
            Answer(0);
        }

        public string Ini => File.ReadAllText(Path.Combine(Folder, "Config", "HarmonyHub.ini"));

        /// <summary>Types one command and returns all that came out until the next prompt.</summary>
        public string Send(string command)
        {
            int mark;
            lock (_output) mark = _output.Length;
            _process.StandardInput.WriteLine(command);
            _process.StandardInput.Flush();
            return Answer(mark);
        }

        /// <summary>Types the command again until its answer contains the text.</summary>
        public string WaitFor(string command, string expected)
        {
            string answer = "";
            for (DateTime end = DateTime.Now.AddSeconds(15); DateTime.Now < end; Thread.Sleep(200))
                if ((answer = Send(command)).Contains(expected)) return answer;
            throw new TimeoutException($"'{command}' never answered '{expected}'; last answer: {answer}");
        }

        /// <summary>The ref of the device or feature of that name in the "devices" list.</summary>
        public int Ref(string name)
        {
            foreach (string line in Send("devices").Split('\n'))
            {
                string[] words = line.Trim().Split(new[] { ' ' }, 2);
                if (words.Length == 2 && (words[1] == name || words[1].StartsWith(name + " = "))) return int.Parse(words[0]);
            }
            throw new InvalidOperationException("no device " + name);
        }

        private string Answer(int mark)
        {
            for (DateTime end = DateTime.Now.AddSeconds(30); DateTime.Now < end; Thread.Sleep(20))
            {
                lock (_output)
                {
                    string text = _output.ToString(mark, _output.Length - mark);
                    int prompt = text.StartsWith("> ") ? 0 : text.IndexOf("\n> ");
                    if (prompt >= 0) return text.Substring(0, prompt);
                }
            }
            throw new TimeoutException("no prompt after: " + _output.ToString(mark, _output.Length - mark));
        }

        public void Dispose()
        {
            _process.StandardInput.WriteLine("quit");
            if (!_process.WaitForExit(15000)) _process.Kill();
        }
    }
}
