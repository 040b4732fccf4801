using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

/// <summary>
/// Runs a plug-in program HSPI_{id}.exe (Program.Main on the stand-in host) in its own process, in a
/// folder of its own (Config/, html/{id}/), and types host commands into it. The HS4 plug-ins' test
/// projects link this file.
/// </summary>
class PluginSession : IDisposable
{
    public static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
    private readonly ProcessStartInfo _start;
    private Process _process;
    private readonly StringBuilder _output = new StringBuilder();
    public string Folder { get; }
    private readonly string _id;
    private int _launched;

    /// <summary>Starts in a new folder whose Config/{id}.ini holds the given lines, or in an old folder; environment entries are NAME=value.</summary>
    public PluginSession(string id, string iniLines = null, string folder = null, params string[] environment)
        : this("HSPI_" + id, "", id, iniLines, folder, environment) { }

    /// <summary>Starts {exe}.exe with the arguments (014: legacy=PATH) in a new folder whose Config/{id}.ini holds the given lines.</summary>
    public static PluginSession Start(string exe, string id, string iniLines, string arguments = "") =>
        new PluginSession(exe, arguments, id, iniLines, null, new string[0]);

    private PluginSession(string exe, string arguments, string id, string iniLines, string folder, string[] environment)
    {
        _id = id;
        Folder = folder ?? Path.Combine(Path.GetTempPath(), id.ToLowerInvariant() + "-" + Guid.NewGuid().ToString("N"));
        MakeFolder(Folder, id, iniLines);
        var start = _start = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe + ".exe") + "\" " + arguments)
        {
            WorkingDirectory = Folder,
            UseShellExecute = false,
            RedirectStandardInput = true,
            RedirectStandardOutput = true
        };
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        foreach (string variable in environment)
        {
            string[] pair = variable.Split(new[] { '=' }, 2);
            start.EnvironmentVariables[pair[0]] = pair[1];
        }
        Launch();
    }

    private void Launch()
    {
        int mark;
        lock (_output) mark = _launched = _output.Length;
        Process process = _process = Process.Start(_start);
        new Thread(() =>
        {
            int c;
            while ((c = process.StandardOutput.Read()) >= 0)
                lock (_output) _output.Append((char)c);
        }) { IsBackground = true }.Start();
        Answer(mark);
    }

    /// <summary>Quits the plug-in and starts it again in the same folder, as a user restarts it.</summary>
    public void Restart()
    {
        Quit();
        Launch();
    }

    /// <summary>A HomeSeer folder: the part's pages (its html/{id}) under html/{id}, and Config/{id}.ini with the lines unless they are null.</summary>
    public static void MakeFolder(string folder, string id, string iniLines)
    {
        Directory.CreateDirectory(Path.Combine(folder, "Config"));
        string pages = Path.GetFullPath(Path.Combine(Bin, "..", "..", "..", "..", "html", id));
        if (Directory.Exists(pages))
            foreach (string page in Directory.GetFiles(pages, "*", SearchOption.AllDirectories))
            {
                string copy = Path.Combine(folder, "html", id, page.Substring(pages.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(page, copy, true);
            }
        if (iniLines != null) File.WriteAllText(Path.Combine(folder, "Config", id + ".ini"), iniLines);
    }

    /// <summary>A loopback port that no one listens on, for a stand-in.</summary>
    public static int FreePort()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    public string Ini => File.ReadAllText(Path.Combine(Folder, "Config", _id + ".ini")).Replace("\r", "");

    /// <summary>Types one command and returns all that came out until the next prompt.</summary>
    public string Send(string command)
    {
        int mark;
        lock (_output) mark = _output.Length;
        _process.StandardInput.WriteLine(command);
        _process.StandardInput.Flush();
        return Answer(mark);
    }

    /// <summary>Types the command again until its answer matches the pattern, and returns that answer.</summary>
    public string WaitFor(string command, string pattern, int seconds = 15)
    {
        string answer = "";
        for (DateTime end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(200))
            if (Regex.IsMatch(answer = Send(command), pattern)) return answer;
        throw new TimeoutException($"'{command}' never answered '{pattern}'; last answer: {answer}");
    }

    /// <summary>Waits until the plug-in has printed the text, at any time since it last started.</summary>
    public void WaitForOutput(string expected)
    {
        for (DateTime end = DateTime.Now.AddSeconds(15); DateTime.Now < end; Thread.Sleep(200))
            lock (_output) if (_output.ToString(_launched, _output.Length - _launched).Contains(expected)) return;
        throw new TimeoutException($"the plug-in never printed '{expected}'");
    }

    /// <summary>The ref of the first device or feature of the last name in the "devices" list that comes below the ones named before it.</summary>
    public int Ref(params string[] names)
    {
        int found = 0;
        foreach (string line in Send("devices").Split('\n'))
        {
            string[] words = line.Trim().Split(new[] { ' ' }, 2);
            if (words.Length == 2 && (words[1] == names[found] || words[1].StartsWith(names[found] + " = ")) && ++found == names.Length)
                return int.Parse(words[0]);
        }
        throw new InvalidOperationException("no device " + string.Join(" / ", names));
    }

    /// <summary>
    /// The logging settings page, alike in 005, 006 and 009: level, file size and archive count are saved,
    /// kept across a restart (the file size within 1 to 100 MB), and Debug logging then shows the post.
    /// </summary>
    public void CheckLoggingSettingsKeptAcrossRestart(string post)
    {
        Assert.Equal("saved", Send("setting settings-logging.loglevel Debug").Trim());
        Send("setting settings-logging.maxfilesize 500");
        Send("setting settings-logging.maxarchivefiles 5");
        Assert.Contains("loglevel=Debug", Ini);
        Restart();
        string settings = Send("settings");
        Assert.Contains("settings-logging.loglevel (Log Level) = Debug", settings);
        Assert.Contains("(Max File Size  (1MB to 100MB)) = 10", settings);
        Assert.Contains("(Max Number of Archive Files  (1 to 10)) = 5", settings);
        Assert.Contains("[Debug] " + _id + ": PostBackProc", Send(post));
    }

    private string Answer(int mark)
    {
        for (DateTime end = DateTime.Now.AddSeconds(120); DateTime.Now < end; Thread.Sleep(20))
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

    public virtual void Dispose() => Quit();

    /// <summary>Types quit; false when the process had to be killed, not having ended within 15 s.</summary>
    public bool Quit()
    {
        if (_process.HasExited) return true;
        _process.StandardInput.WriteLine("quit");
        if (_process.WaitForExit(15000)) return true;
        _process.Kill();
        return false;
    }
}
