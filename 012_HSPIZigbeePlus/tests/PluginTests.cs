/*
 * End-to-end tests of the Zigbee plug-in. The fixture fills a throwaway folder with the plug-in's
 * html and bin folders, an INI that sets the broker port and credentials, and a packed Zigbee2MQTT
 * package. It then starts the plug-in with dotnet and waits for the background installation to
 * finish. Tests drive the plug-in by writing "post page json" lines to its standard input and
 * matching the JSON page actions it prints. xUnit shares one fixture across the class, so the
 * process, its configuration file and the bridge's state carry over from test to test.
 */
using MQTTnet;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

/// <summary>
/// Runs the plug-in (Program.Main on the stand-in HomeSeer host) in its own folder, as HomeSeer
/// would, with the Zigbee2MQTT stand-in packed beside the install script; typed commands go to
/// its standard input.
/// </summary>
public sealed class PluginFixture : IDisposable
{
    public readonly string Folder = Path.Combine(Path.GetTempPath(), "zigbeeplus-" + Guid.NewGuid().ToString("N"));
    public readonly int BrokerPort;
    private readonly Process _plugin;
    private readonly BlockingCollection<string> _lines = new BlockingCollection<string>();
    /// <summary>Every line the plug-in printed, the host's log included.</summary>
    public readonly ConcurrentQueue<string> Output = new ConcurrentQueue<string>();

    public PluginFixture()
    {
        // Binding to port 0 lets the OS pick a free port; the listener is stopped at once so the
        // plug-in's broker can take that port.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        BrokerPort = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();

        string output = AppContext.BaseDirectory;
        CopyFolder(Path.Combine(output, "html"), Path.Combine(Folder, "html"));
        CopyFolder(Path.Combine(output, "bin"), Path.Combine(Folder, "bin"));
        Directory.CreateDirectory(Path.Combine(Folder, "Config"));
        // The username hs set here is what the wait loop below looks for in the Zigbee2MQTT
        // configuration.
        File.WriteAllText(Path.Combine(Folder, "Config", "ZigbeePlus.ini"), $"[MQTT]\nport={BrokerPort}\nusername=hs\npassword=secret\n");
        string standIn = Path.GetFullPath(Path.Combine(output, "../../../../../stubs/Zigbee2Mqtt"));
        Process.Start(new ProcessStartInfo("npm", $"pack \"{standIn}\" --pack-destination bin/ZigbeePlus") { WorkingDirectory = Folder, RedirectStandardOutput = true }).WaitForExit();

        _plugin = Process.Start(new ProcessStartInfo("dotnet", $"\"{Path.Combine(output, "HSPI_ZigbeePlus.dll")}\"")
        {
            WorkingDirectory = Folder,
            RedirectStandardInput = true,
            RedirectStandardOutput = true,
        });
        // Each line goes both to the queue that Post consumes and to Output, which keeps every
        // line for later assertions.
        _plugin.OutputDataReceived += (s, e) => { if (e.Data != null) { _lines.Add(e.Data); Output.Enqueue(e.Data); } };
        _plugin.BeginOutputReadLine();

        // The installation runs in the background; the page shows the adapter once the
        // configuration written at its end points at the broker.
        for (int i = 0; i < 300 && (!File.Exists(ConfigFile) || !File.ReadAllText(ConfigFile).Contains("'user': 'hs'")); i++)
        {
            Thread.Sleep(1000);
        }
    }

    public string ConfigFile => Path.Combine(Folder, "Data/ZigbeePlus/zigbee2mqtt/data/configuration.yaml");

    /// <summary>Posts to a page and returns its page actions as (action, selector, value).</summary>
    public (string Action, string Selector, string Value)[] Post(string page, string json)
    {
        // The action name is read back so the reply can be matched to this request.
        string action = (string)JObject.Parse(json)["action"];
        _plugin.StandardInput.WriteLine($"post {page} {json}");
        // Each TryTake waits up to 90 seconds for the next line, so the total wait can run longer
        // while unrelated lines keep arriving; lines that do not match are dropped from the queue
        // but remain in Output.
        while (_lines.TryTake(out string line, TimeSpan.FromSeconds(90)))
        {
            // Removes leading '>' and space characters so the JSON starts the line.
            line = line.TrimStart('>', ' ');
            // A line counts as the reply only if it is a PageActions object whose last property
            // names this request's action.
            if (line.StartsWith("{\"PageActions\"") && line.EndsWith($"\"Action\":\"{action}\"}}"))
            {
                return JObject.Parse(line)["PageActions"].Select(a => ((string)a["Action"], (string)a["Selector"], (string)a["Value"])).ToArray();
            }
        }
        throw new TimeoutException("no answer to " + json);
    }

    /// <summary>
    /// By default this loads the back-end page and returns the value set on #status-div.
    /// </summary>
    public string Status(string page = "z2m-backend.html", string json = "{\"action\":\"load-page\"}") =>
        Post(page, json).First(a => a.Selector == "#status-div").Value;

    private static void CopyFolder(string from, string to)
    {
        foreach (string file in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
        {
            string target = Path.Combine(to, Path.GetRelativePath(from, file));
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.Copy(file, target);
        }
    }

    public void Dispose()
    {
        _plugin.StandardInput.WriteLine("quit");
        // Waits up to 30 seconds for quit to end the process, then kills it and its child
        // processes, so the folder can be deleted.
        if (!_plugin.WaitForExit(30000)) _plugin.Kill(true);
        Directory.Delete(Folder, true);
    }
}

public class PluginTests : IClassFixture<PluginFixture>
{
    private readonly PluginFixture _plugin;

    public PluginTests(PluginFixture plugin)
    {
        _plugin = plugin;
    }

    /// <summary>
    /// Takes the digits after PID= in the status text; int.Parse throws if the status contains
    /// none.
    /// </summary>
    private static int NodePid(string status) => int.Parse(Regex.Match(status, @"PID=(\d+)").Groups[1].Value);

    [Fact]
    public void BackEndPageSavesTheAdapterStartsAndStopsTheBridge()
    {
        var load = _plugin.Post("z2m-backend.html", "{\"action\":\"load-page\"}");
        Assert.Contains("NOT running", load.First(a => a.Selector == "#status-div").Value);
        Assert.Contains(("set_value", "#connection-type", "serial"), load);
        Assert.Contains(("set_value", "#adapter-type", "ezsp"), load);
        Assert.Contains("id='serial-port'", load.First(a => a.Selector == "#serial-port-div").Value);

        var saved = _plugin.Post("z2m-backend.html", "{\"action\":\"save-settings\",\"serial-port\":\"tcp://127.0.0.1:6638\",\"adapter-type\":\"zstack\"}");
        Assert.Contains(("popsuccessmessage", "", "Adapter Settings saved successfully."), saved);
        Assert.Contains(("set_value", "#connection-type", "network"), saved);
        Assert.Contains("'port': 'tcp://127.0.0.1:6638'", File.ReadAllText(_plugin.ConfigFile));
        // An empty value leaves that setting as it is.
        saved = _plugin.Post("z2m-backend.html", "{\"action\":\"save-settings\",\"serial-port\":\"/dev/ttyACM0\",\"adapter-type\":\"\"}");
        Assert.Contains(("set_value", "#connection-type", "serial"), saved);
        Assert.Contains(("set_value", "#adapter-type", "zstack"), saved);

        var started = _plugin.Post("z2m-backend.html", "{\"action\":\"start\"}");
        Assert.Contains(("popsuccessmessage", "", "Zigbee2MQTT started successfully."), started);
        int pid = NodePid(started.First(a => a.Selector == "#status-div").Value);
        Assert.Equal("node", Process.GetProcessById(pid).ProcessName);
        Assert.Contains(("add_prop", "#start-btn", "disabled"), started);
        Assert.Contains(_plugin.Output, l => l.Contains($"[Info] ZigbeePlus: Zigbee2MQTT started successfully, monitoring Node process pid={pid}."));

        var stopped = _plugin.Post("z2m-backend.html", "{\"action\":\"stop\"}");
        Assert.Contains("NOT running", stopped.First(a => a.Selector == "#status-div").Value);
        // Stopping must end the node process, not just change the status.
        Assert.True(Process.GetProcesses().All(p => p.Id != pid));
    }

    [Fact]
    public void FrontEndPagePointsTheFrameAtTheBridgesFrontendPort()
    {
        // Sets the frontend port in the YAML to 8097 before starting, so the frame address can be
        // checked exactly; the change persists for later tests that share the fixture.
        File.WriteAllText(_plugin.ConfigFile, Regex.Replace(File.ReadAllText(_plugin.ConfigFile), @"'frontend':\n  'port': \d+", "'frontend':\n  'port': 8097"));
        _plugin.Post("z2m-backend.html", "{\"action\":\"start\"}");
        try
        {
            var load = _plugin.Post("z2m-frontend.html", "{\"action\":\"load-page\",\"hostname\":\"hs-host\"}");
            Assert.Equal(new[] { ("set_src_attr", "#z2m-frontend-iframe", "http://hs-host:8097") }, load);
        }
        finally
        {
            _plugin.Post("z2m-backend.html", "{\"action\":\"stop\"}");
        }
    }

    [Fact]
    public async Task BrokerTakesOnlyTheConfiguredCredentials()
    {
        var client = new MqttClientFactory().CreateMqttClient();
        var options = new MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", _plugin.BrokerPort);
        // One client first tries a wrong password, then the one from the INI.
        Assert.Equal(MqttClientConnectResultCode.BadUserNameOrPassword, (await client.ConnectAsync(options.WithCredentials("hs", "wrong").Build())).ResultCode);
        Assert.Equal(MqttClientConnectResultCode.Success, (await client.ConnectAsync(options.WithCredentials("hs", "secret").Build())).ResultCode);
    }

    [Fact]
    public void BridgeRestartsAfterAnExitUntilStopped()
    {
        int pid = NodePid(_plugin.Post("z2m-backend.html", "{\"action\":\"start\"}").First(a => a.Selector == "#status-div").Value);
        Process.GetProcessById(pid).Kill();

        string status = "";
        // Polls once a second for up to a minute until the status reports a running bridge again.
        for (int i = 0; i < 60 && !status.Contains("is running"); i++)
        {
            Thread.Sleep(1000);
            status = _plugin.Status();
        }
        Assert.NotEqual(pid, NodePid(status));

        _plugin.Post("z2m-backend.html", "{\"action\":\"stop\"}");
        // Twelve seconds give any pending restart time to happen, so a bridge that came back would
        // show as running.
        Thread.Sleep(12000);
        Assert.Contains("NOT running", _plugin.Status());
    }
}
