/*
 * Installs, configures, starts and stops a Zigbee2MQTT instance that runs under Node.js next to
 * the plugin. CheckInstallation installs Node.js and Zigbee2MQTT through platform scripts or an
 * MSI, and records the installed Zigbee2MQTT version in an INI setting. On a first install it also
 * writes a default configuration.yaml. Start launches node through a shell, waits for the MQTT
 * client to report the bridge online, then finds the node child process and keeps it; an exit that
 * Stop did not request triggers a delayed restart. The parsed YAML is cached in _config and
 * reloaded at most every two seconds, and the config getters and setters do nothing while
 * IsInstalling is true.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Management;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using HSPI_ZigbeePlus.Util;
using Newtonsoft.Json;
using YamlDotNet.Core;
using YamlDotNet.Serialization;
using YamlDotNet.Serialization.EventEmitters;
using YamlDotNet.Serialization.NamingConventions;
using YamlDotNet.Serialization.ObjectGraphVisitors;
using Version = System.Version;

namespace HSPI_ZigbeePlus
{
    /// <summary>
    /// One instance owns a single node process handle, and Start, Stop and the config accessors
    /// share the cached _config and the state flags below.
    /// </summary>
    class Z2MServer
    {
        /// <summary>
        /// Progress values published through InstallationStep while CheckInstallation runs. On
        /// Windows they follow the declared order; Linux skips NodeJsDownload. The value returns to
        /// None when installation ends.
        /// </summary>
        public enum EInstallationStep
        { 
            None,
            NodeJsCheck,
            NodeJsDownload,
            NodeJsInstall,
            Z2MCheck,
            Z2MInstall,
            Z2MConfig,
        }

        /// <summary>
        /// Used only for the Windows MSI download; on Linux the major version from
        /// GetMinimumNodeJsVersion is passed to install_nodejs.sh instead.
        /// </summary>
        private const string INSTALL_WINDOWS_NODEJS_VERSION = "20.18.0";
        /// <summary>
        /// Passed to the install scripts and stored in the INI setting, then compared with the
        /// stored value to decide whether an existing install must be updated.
        /// </summary>
        private const string Z2M_VERSION = "1.40.2";
        /// <summary>
        /// These paths are relative, so they resolve against the process's current working
        /// directory.
        /// </summary>
        private const string PLUGIN_BIN_DIR = "./bin/ZigbeePlus";
        private const string PLUGIN_DATA_DIR = "./Data/ZigbeePlus";
        private const string Z2M_INSTALL_DIR = "./Data/ZigbeePlus/zigbee2mqtt";
        /// <summary>
        /// LoadConfig reads this file and SaveConfig rewrites it whole.
        /// </summary>
        private const string Z2M_CONFIG_FILE = "./Data/ZigbeePlus/zigbee2mqtt/data/configuration.yaml";

        /// <summary>
        /// The node child process, not the shell that Start launches. It is null when no node child
        /// was found or after Stop.
        /// </summary>
        private Process _nodeProcess;

        /// <summary>
        /// Top-level YAML mapping. Nested mappings read back from the file arrive as
        /// Dictionary&lt;object, object&gt;, which is the type the serial and mqtt accessors cast
        /// to.
        /// </summary>
        private Dictionary<string, object> _config = null;
        /// <summary>
        /// MinValue makes the first LoadConfig call read the file regardless of the throttle.
        /// </summary>
        private DateTime _lastConfigLoad = DateTime.MinValue;

        private Controller _controller = Controller.GetInstance();

        /// <summary>
        /// Recreated on each Start and signaled by BridgeStateEventHandler. Being a manual-reset
        /// event, it stays set, so an online report that arrives before WaitOne is not lost.
        /// </summary>
        private ManualResetEvent _onlineEvent = null;

        /// <summary>
        /// Start clears this flag and Stop sets it; OnNodeProcessExited restarts node only while it
        /// is false.
        /// </summary>
        private bool _stopCalled = false;

        #region Properties

        /// <summary>
        /// Gives "Unknown" when no node process is held.
        /// </summary>
        public string NodePid => _nodeProcess?.Id.ToString() ?? "Unknown";

        public bool IsRunning => _nodeProcess != null && !_nodeProcess.HasExited;

        /// <summary>
        /// Set once Start has passed its checks and cleared in Start's finally block; a second
        /// Start while this is true returns without launching.
        /// </summary>
        public bool IsStarting { get; private set; }

        /// <summary>
        /// While true, GetSerialPort and GetAdapterType return "" and the setters do nothing. As a
        /// result, Start also declines to run during installation.
        /// </summary>
        public bool IsInstalling { get; private set; }

        public EInstallationStep InstallationStep { get; private set; }
        #endregion Properties

        #region Methods

        public Z2MServer()
        {

        }

        /// <summary>
        /// Returns true only when a node child process was found and hooked for exit monitoring.
        /// Every failure path returns false, after logging or after scheduling a retry.
        /// </summary>
        public bool Start()
        {
            bool started = false;

            try
            {
                _stopCalled = false;

                // GetSerialPort returns "" while installing or when config.yaml has no
                // serial.port, so on Windows node is not started until a port has been set.
                if (string.IsNullOrEmpty(GetSerialPort()))
                {
                    Logger.LogDebug("Zigbee adapter is not configured, ignoring start request for Zigbee2MQTT.");
                    return started;
                }

                if (IsRunning)
                {
                    Logger.LogWarning("Zigbee2MQTT is already running, ignoring start request.");
                    return started;
                }

                if (IsStarting)
                {
                    Logger.LogWarning("Zigbee2MQTT is already starting, ignoring new start request.");
                    return started;
                }

                IsStarting =  true;

                Logger.LogInfo("Starting Zigbee2MQTT server");

                // Wait for Online event from Zigbee2MQTT
                _onlineEvent = new ManualResetEvent(false);
                // Subscribed before node is launched so that an early online report is caught; the
                // finally block removes it.
                _controller.Zigbee2MqttClient.BridgeStateEvent += BridgeStateEventHandler;

                // https://stackoverflow.com/a/4364617
                ProcessStartInfo psiOpt = new ProcessStartInfo();

                // Both branches start a shell that runs node index.js, so the Process returned
                // below is the shell, and node has to be found among its children.
                if (!Utils.IsRunningOnWindows())
                {
                    psiOpt.FileName = "/bin/bash";
                    psiOpt.Arguments = "-c \"sudo node index.js\"";
                }
                else
                {
                    psiOpt.FileName = "cmd.exe";
                    psiOpt.Arguments = "/C node index.js";
                }

                // With UseShellExecute false, WorkingDirectory becomes the shell's current
                // directory, so index.js resolves inside the Zigbee2MQTT install folder.
                psiOpt.UseShellExecute = false;
                // ProcessStartInfo.WindowStyle only works with ShellExecute = true, not possible to hide node consoles?
                psiOpt.WorkingDirectory = Z2M_INSTALL_DIR;

                Process process = Process.Start(psiOpt);

                _nodeProcess = null;
                // Blocks the calling thread for up to 60 s. The child lookup below runs whether or
                // not the bridge came online.
                if (_onlineEvent.WaitOne(60000))
                {
                    Logger.LogDebug("Online event received.");
                }
                else
                {
                    Logger.LogDebug("No online event received after waiting 60s.");
                }

                // Get Node process as a child process
                Logger.LogDebug("Looking for Node child process.");
                IEnumerable<Process> childProcesses;
                if (Utils.IsRunningOnWindows())
                {
                    // Both helpers list direct children only, by parent PID.
                    childProcesses = GetChildWindowsProcesses(process);
                }
                else
                {
                    childProcesses = GetChildLinuxProcesses(process);
                }

                // The first child whose name is exactly "node" is taken and the search stops.
                foreach (Process p in childProcesses)
                {
                    if (p.ProcessName == "node")
                    {
                        _nodeProcess = p;
                        break;
                    }
                }

                // RestartWithDelay is not awaited: Start returns false at once, and the retry
                // calls Start again after two minutes, so repeated failures retry every two
                // minutes.
                if (_nodeProcess == null)
                {
                    Logger.LogWarning("Zigbee2MQTT failed to start, cannot find Node process. Check the Zigbee2MQTT logs in ./Data/ZigbeePlus/zigbee2mqtt/data/log for more information.");

                    // Auto restart
                    RestartWithDelay(TimeSpan.FromMinutes(2));
                }
                else
                {
                    Logger.LogInfo($"Zigbee2MQTT started successfully, monitoring Node process pid={_nodeProcess.Id}.");

                    // Auto restart
                    _nodeProcess.EnableRaisingEvents = true;
                    // The Exited event fires only because EnableRaisingEvents was set on the line
                    // above.
                    _nodeProcess.Exited += OnNodeProcessExited;

                    started = true;
                }
            }
            catch (Exception e)
            {
                // Any exception, including one from the child-process lookup, leaves started false
                // and schedules no restart.
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
            finally
            {
                // The finally block runs on every return path, including the early returns above.
                // Removing a handler that was never added has no effect.
                IsStarting = false;
                _controller.Zigbee2MqttClient.BridgeStateEvent -= BridgeStateEventHandler;
            }

            return started;
        }

        #region Windows process control

        /// <summary>
        /// Passed as dwCtrlEvent to GenerateConsoleCtrlEvent.
        /// </summary>
        internal const int CTRL_C_EVENT = 0;

        /// <summary>
        /// Signature expected by SetConsoleCtrlHandler; this code only ever passes null.
        /// </summary>
        private delegate bool ConsoleCtrlDelegate(uint CtrlType);

        /// <summary>
        /// With process group 0, the Win32 call sends the event to every process attached to the
        /// caller's console.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern bool GenerateConsoleCtrlEvent(uint dwCtrlEvent, uint dwProcessGroupId);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool AttachConsole(uint dwProcessId);

        [DllImport("kernel32.dll", SetLastError = true, ExactSpelling = true)]
        private static extern bool FreeConsole();

        /// <summary>
        /// Passing null with Add true makes the calling process ignore Ctrl+C; passing false
        /// restores default handling.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern bool SetConsoleCtrlHandler(ConsoleCtrlDelegate HandlerRoutine, bool Add);

        #endregion Windows process control

        /// <summary>
        /// _stopCalled is set first so that the Exited event caused by this stop does not schedule
        /// a restart. A graceful stop gets 20 s; after that the process is killed.
        /// </summary>
        public void Stop()
        {
            try
            {
                _stopCalled = true;

                // When no live node process exists, the only effect is setting _stopCalled.
                if (_nodeProcess != null && !_nodeProcess.HasExited)
                {
                    Logger.LogInfo("Stopping Zigbee2MQTT server");

                    if (Utils.IsRunningOnWindows())
                    {
                        StopWindowsProcess(_nodeProcess, 20000);
                    }
                    else
                    {
                        StopLinuxProcess(_nodeProcess, 20000);
                    }

                    // The return value of the Stop*Process helpers is ignored; HasExited alone
                    // decides whether to kill.
                    if (!_nodeProcess.HasExited)
                    {
                        // The process refuses to exit with Ctrl+C, kill it
                        Logger.LogDebug($"Killing node process {_nodeProcess.Id}");
                        _nodeProcess.Kill();
                    }

                    // Clearing the handle makes IsRunning false and NodePid "Unknown".
                    _nodeProcess = null;
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// With a positive delay, Start runs in the continuation after Task.Delay. With a zero or
        /// negative delay, Start runs synchronously on the caller's thread. Callers do not await
        /// the returned Task.
        /// </summary>
        async private Task RestartWithDelay(TimeSpan delay)
        {
            // Init
            if (delay.TotalSeconds > 0)
            {
                Logger.LogInfo($"Waiting {delay.TotalSeconds}s before attempting to restart Zigbee2MQTT");
                await Task.Delay(delay);
            }
            Start();
        }

        /// <summary>
        /// Raised on a thread-pool thread when node exits. It restarts after 10 s unless Stop
        /// requested the exit.
        /// </summary>
        private void OnNodeProcessExited(object sender, EventArgs e)
        {
            try
            {
                if (!_stopCalled)
                {
                    Logger.LogWarning("Zigbee2MQTT server has exited unexpectedly");
                    // The exit details are read in their own try so that a failure reading them
                    // still reaches the restart below.
                    try
                    {
                        Logger.LogDebug($"Exit time    : {_nodeProcess.ExitTime}");
                        Logger.LogDebug($"Exit code    : {_nodeProcess.ExitCode}");
                        Logger.LogDebug($"Elapsed time : {Math.Round((_nodeProcess.ExitTime - _nodeProcess.StartTime).TotalSeconds)} s");
                    }
                    catch (Exception)
                    {
                    }
                    RestartWithDelay(TimeSpan.FromSeconds(10));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Node.js is checked first because its result feeds the Zigbee2MQTT decision. IsInstalling
        /// is held true for the whole run so that the config accessors stay out of the way while
        /// files are being replaced.
        /// </summary>
        public void CheckInstallation()
        {
            try
            {
                InstallationStep = EInstallationStep.None;
                IsInstalling = true;

                // Node.js check
                bool nodeJsInstalled = CheckNodeJsInstallation();

                // Reached even when the Node.js check failed, because CheckNodeJsInstallation
                // catches its own exceptions and returns false.
                InstallationStep = EInstallationStep.Z2MCheck;

                // First check if Z2M needs installing or updating
                bool updateZ2MInstall = false;
                bool createZ2MConfig = false;
                // An existing node_modules folder means a prior install. It is reinstalled when
                // Node.js was just installed, when no version is recorded, or when the recorded
                // version is older; for example, a recorded 1.39.0 is below 1.40.2. A malformed
                // recorded version makes Version.Parse throw, and the outer catch then skips the
                // remaining steps.
                if (Directory.Exists($"{Z2M_INSTALL_DIR}/node_modules"))
                {
                    string z2mVersion = _controller.HS.GetINISetting("ZIGBEE2MQTT", "version", "", _controller.IniFile);
                    if (nodeJsInstalled || string.IsNullOrEmpty(z2mVersion) || Version.Parse(Z2M_VERSION) > Version.Parse(z2mVersion))
                    {
                        updateZ2MInstall = true;
                    }
                }
                else
                {
                    // No node_modules means a fresh install, and a default config is written only
                    // when configuration.yaml does not exist yet.
                    updateZ2MInstall = true;

                    // If this is the first time ZigbeePlus is installing Z2M we need to create a default configuration, otherwise Z2M will start the configuration wizard, creating the
                    // configuration.yaml file and never returning, which will confuse this installation code that waits for the process to exit
                    if (!File.Exists($"{Z2M_CONFIG_FILE}"))
                    {
                        createZ2MConfig = true;
                    }
                }

                // The version is saved only when no install was needed or the install script
                // exited with code 0.
                bool installed = !updateZ2MInstall;
                if (updateZ2MInstall)
                {
                    // The firewall rule below is added after every install attempt, whether or not
                    // it succeeded.
                    installed = DownloadAndInstallZ2M();

                    // Windows Firewall rule for the Zigbee2MQTT frontend
                    CreateFirewallRule();
                }

                // Update the version of the Z2M installation in the HS config
                if (installed)
                {
                    // Recording the version stops the next CheckInstallation from reinstalling the
                    // same release.
                    _controller.HS.SaveINISetting("ZIGBEE2MQTT", "version", Z2M_VERSION, _controller.IniFile);
                }

                // Update zigbee configuration.yaml set Zigbee2MQTT for bridging purpose
                if (createZ2MConfig)
                {
                    // Runs after the install step, so it edits whatever configuration.yaml exists
                    // at that point. Any LoadConfig failure is logged, and the method's own catch
                    // absorbs the rest.
                    UpdateDefaultConfig();
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
            finally
            {
                // The finally block resets the flags even after an exception, which re-enables the
                // config accessors.
                IsInstalling = false;
                InstallationStep = EInstallationStep.None;
            }
        }

        /// <summary>
        /// Any state other than "online" is ignored.
        /// </summary>
        private void BridgeStateEventHandler(object sender, Zigbee2MqttNet.Events.BridgeStateEventArgs e)
        {
            try
            {
                if (e.State == "online")
                {
                    _onlineEvent.Set();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        #region Zigbee2MQTT Configuration file manipulation

        /// <summary>
        /// Reads are throttled: a load at t=0 s serves calls at t=1.5 s from the cache, and a call
        /// at t=2.1 s reads again; forceLoad skips the check. On failure, the previous _config and
        /// timestamp are kept, so the next call retries.
        /// </summary>
        private void LoadConfig(bool forceLoad = false)
        {
            try
            {
                // Limit file accesses, only read file max once every 2 secs
                if (forceLoad || DateTime.Now.Subtract(_lastConfigLoad) > TimeSpan.FromSeconds(2))
                {
                    Logger.LogDebug($"Loading Z2M config from {Z2M_CONFIG_FILE}");
                    var deserializerB = new DeserializerBuilder();
                    // Lets unquoted scalars such as false or 8080 come back as bool or numeric
                    // values rather than strings.
                    deserializerB.WithAttemptingUnquotedStringTypeDeserialization();
                    var iDeserializer = deserializerB.Build();
                    _config = iDeserializer.Deserialize<Dictionary<string, object>>(File.ReadAllText(Z2M_CONFIG_FILE));

                    _lastConfigLoad = DateTime.Now;
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// Serializes all of _config over the file, then force-reloads it. The reload replaces the
        /// Dictionary&lt;string, object&gt; maps built by UpdateDefaultConfig with the
        /// Dictionary&lt;object, object&gt; maps that the accessors cast to.
        /// </summary>
        private void SaveConfig()
        {
            try
            {
                Logger.LogDebug($"Saving Z2M config to {Z2M_CONFIG_FILE}");

                var serializerB = new SerializerBuilder();
                // Wraps the builder's default emitter chain so that string scalars get single
                // quotes before the remaining emitters run.
                serializerB.WithEventEmitter(nextEmitter => new SingleQuoteStringEventEmitter(nextEmitter));
                var serializer = serializerB.Build();
                string configYaml = serializer.Serialize(_config);

                File.WriteAllText(Z2M_CONFIG_FILE, configYaml);

                // Force reload
                LoadConfig(true);
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        // Quote string values with single-quote
        private class SingleQuoteStringEventEmitter : ChainedEventEmitter
        {
            public SingleQuoteStringEventEmitter(IEventEmitter nextEmitter)
                : base(nextEmitter) { }

            /// <summary>
            /// Only scalars whose source CLR type is string are forced to single quotes. "GENERATE"
            /// is written as 'GENERATE' while 8080 and false stay plain, so strings that look like
            /// numbers or booleans are reread as strings.
            /// </summary>
            public override void Emit(ScalarEventInfo eventInfo, IEmitter emitter)
            {
                if (eventInfo.Source.Type == typeof(string))
                {
                    eventInfo.Style = YamlDotNet.Core.ScalarStyle.SingleQuoted;
                }

                base.Emit(eventInfo, emitter);
            }
        }

        /// <summary>
        /// Replaces the permit_join, frontend, mqtt, serial and advanced entries wholesale,
        /// dropping any keys already nested under them, and keeps other top-level keys from the
        /// loaded file.
        /// </summary>
        private void UpdateDefaultConfig()
        {
            try
            {
                InstallationStep = EInstallationStep.Z2MConfig;

                // A result of 0 means no port in 8080–8099 is free, so 8080 is written anyway with
                // a warning.
                int frontEndPort = Utils.GetFirstFreePort(8080, 8099);
                if (frontEndPort == 0)
                {
                    Logger.LogWarning("Cannot find a free port between 8080 and 8099 for the Zigbee2MQTT Front-End. You will need to manually set the port in ./Data/ZigbeePlus/zigbee2mqtt/data/configuration.yaml.");
                    frontEndPort = 8080;
                }

                // Not forced, so a load made within the last two seconds is reused.
                LoadConfig();

                _config["permit_join"] = false;

                _config["frontend"] = new Dictionary<string, object>()
                {
                    { "port", frontEndPort }
                };

                // A null base topic becomes an empty string; the server URL is built from the
                // controller's broker address and port.
                _config["mqtt"] = new Dictionary<string, object>()
                {
                    { "base_topic", _controller.Zigbee2MqttBaseTopic ?? "" },
                    { "server", $"mqtt://{_controller.MqttBrokerIpAddress}:{_controller.MqttBrokerPort}" },
                };

                // On Windows the port stays empty, so Start refuses to launch node until
                // SetSerialPort supplies one.
                _config["serial"] = new Dictionary<string, object>()
                {
                    // Necessary if running on the HomeSeer host
                    { "port", Utils.IsRunningOnWindows() ? "" : "/dev/ttyACM0" },
                    { "adapter", "ezsp" },
                    // zstack, ember, deconz (https://www.zigbee2mqtt.io/advanced/zigbee/04_advanced_zigbee.html#serial-section)
                };

                // Only ext_pan_id is generated here, from eight System.Random bytes; pan_id and
                // network_key are written as the literal GENERATE.
                Random random = new();
                byte[] randomBytes = new byte[8];
                random.NextBytes(randomBytes);
                _config["advanced"] = new Dictionary<string, object>()
                {
                    { "pan_id", "GENERATE" },
                    // YamlDotNet will save byte[] as !!binary which Z2M does not like, send an array of bytes, it's the equivalent
                    { "ext_pan_id", randomBytes },
                    { "network_key", "GENERATE" },
                };

                SaveConfig();
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// Returns "" while installing, or when the serial map or its port key is missing. A null
        /// YAML value comes back as null, which Start's empty check also treats as "not
        /// configured".
        /// </summary>
        public string GetSerialPort()
        {
            string port = "";

            if (!IsInstalling)
            {
                LoadConfig();

                if (_config.ContainsKey("serial"))
                {
                    var serial = (Dictionary<object, object>)_config["serial"];
                    if (serial.ContainsKey("port"))
                    {
                        port = (string)serial["port"];
                    }
                }
            }

            return port;
        }

        /// <summary>
        /// Creates the serial map when absent and writes the file at once. During installation the
        /// call is silently ignored.
        /// </summary>
        public void SetSerialPort(string port)
        {
            if (!IsInstalling)
            {
                LoadConfig();

                if (!_config.ContainsKey("serial"))
                {
                    _config["serial"] = new Dictionary<object, object>();
                }

                var serial = (Dictionary<object, object>)_config["serial"];
                serial["port"] = port;

                SaveConfig();
            }
        }

        /// <summary>
        /// Same lookup as GetSerialPort, for the adapter key.
        /// </summary>
        public string GetAdapterType()
        {
            string adapter = "";

            if (!IsInstalling)
            {
                LoadConfig();

                if (_config.ContainsKey("serial"))
                {
                    var serial = (Dictionary<object, object>)_config["serial"];
                    if (serial.ContainsKey("adapter"))
                    {
                        adapter = (string)serial["adapter"];
                    }
                }
            }

            return adapter;
        }

        /// <summary>
        /// Same write path as SetSerialPort, for the adapter key.
        /// </summary>
        public void SetAdapterType(string adapter)
        {
            if (!IsInstalling)
            {
                LoadConfig();

                if (!_config.ContainsKey("serial"))
                {
                    _config["serial"] = new Dictionary<object, object>();
                }

                var serial = (Dictionary<object, object>)_config["serial"];
                serial["adapter"] = adapter;

                SaveConfig();
            }
        }

        /// <summary>
        /// Overwrites only server, user and password; other mqtt keys such as base_topic are kept.
        /// All three values are written into configuration.yaml as quoted strings.
        /// </summary>
        public void SetMqttServer(string server, string username, string password)
        {
            if (!IsInstalling)
            {
                LoadConfig();

                if (!_config.ContainsKey("mqtt"))
                {
                    _config["mqtt"] = new Dictionary<object, object>();
                }

                var mqtt = (Dictionary<object, object>)_config["mqtt"];
                mqtt["server"] = server;
                mqtt["user"] = username;
                mqtt["password"] = password;

                SaveConfig();
            }
        }

        #endregion Zigbee2MQTT Configuration file manipulation

        /// <summary>
        /// Builds the path from the system folder's drive root: C:\Windows\System32 gives C:\ and
        /// then C:\Program Files\nodejs.
        /// </summary>
        private string GetNodeJsWindowsPath()
        {
            return $"{Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System))}Program Files\\nodejs";
        }

        // Return true if nodejs has been installed
        private bool CheckNodeJsInstallation()
        {
            // Returns true when an install was attempted, even if the installer failed, because
            // DownloadAndInstallNodeJs only logs failures. Returns false when an adequate version
            // exists or when an exception occurs first.
            bool installed = false;

            try
            {
                InstallationStep = EInstallationStep.NodeJsCheck;

                if (Utils.IsRunningOnWindows())
                {
                    string nodeJsPath = GetNodeJsWindowsPath();
                    string path = Environment.GetEnvironmentVariable("Path");
                    // SetEnvironmentVariable without a target changes only this process's Path.
                    // Child shells inherit it, so node resolves even when the inherited Path lacks
                    // the Node.js folder.
                    if (!path.Contains(nodeJsPath))
                    {
                        Logger.LogDebug("Setting NodeJs in the Path");
                        Environment.SetEnvironmentVariable("Path", path + ";" + nodeJsPath);
                    }
                }

                bool needNodeJsInstall = true;

                // Check if a valid version of Node.js is installed
                Version nodeVersion = GetNodeJsInstalledVersion();
                // Null means node could not be run or printed nothing starting with "v".
                if (nodeVersion == null)
                {
                    Logger.LogInfo($"Node.js is not installed.");
                }
                else
                {
                    Logger.LogInfo($"Node.js version {nodeVersion} is installed.");
                    // For example, an installed 18.19.0 is below the default minimum of 20.0 and
                    // triggers an install, but on Debian 10 the minimum is 18.0, so it is kept.
                    if (nodeVersion >= GetMinimumNodeJsVersion())
                    {
                        needNodeJsInstall = false;
                    }
                }

                if (needNodeJsInstall)
                {
                    DownloadAndInstallNodeJs();
                    installed = true;
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }

            return installed;
        }

        /// <summary>
        /// Runs node's version flag through a shell and reads stdout to its end; output such as
        /// "v20.18.0" yields Version 20.18.0. A missing node writes its error to the unredirected
        /// stderr, leaving stdout empty, so the result is null. Parse errors are logged and also
        /// give null.
        /// </summary>
        private static Version GetNodeJsInstalledVersion()
        {
            Version installedVersion = null;

            try
            {
                ProcessStartInfo psiOpt = new ProcessStartInfo();

                // node --version outputs its result on the standard output.

                if (!Utils.IsRunningOnWindows())
                {
                    psiOpt.FileName = "/bin/bash";
                    psiOpt.Arguments = "-c \"node -v\"";
                }
                else
                {
                    psiOpt.FileName = "cmd.exe";
                    psiOpt.Arguments = "/C node --version";
                }

                psiOpt.RedirectStandardOutput = true;
                psiOpt.UseShellExecute = false;

                Process pProcess = new Process
                {
                    StartInfo = psiOpt
                };

                pProcess.Start();

                string resultStr = pProcess.StandardOutput.ReadToEnd();
                if (resultStr.StartsWith("v"))
                {
                    installedVersion = new Version(resultStr.Substring(1));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }

            return installedVersion;
        }

        /// <summary>
        /// Linux runs install_nodejs.sh with the required major version; Windows downloads the MSI
        /// into ./Temp and runs msiexec silently. The outcome is only logged, and nothing is
        /// returned to the caller.
        /// </summary>
        private void DownloadAndInstallNodeJs()
        {
            try
            {
                if (!Utils.IsRunningOnWindows())
                {
                    InstallationStep = EInstallationStep.NodeJsInstall;

                    // Nodesource repos are not compatible with Debian Buster and older.
                    // Z2M still works on Debian Buster with Node.js v18.x
                    Version installVersion = GetMinimumNodeJsVersion();
                    
                    // Make sure the file has the rights so that the execution will succeed
                    ChangeLinuxFileAccessRights($"{PLUGIN_BIN_DIR}/install_nodejs.sh", "755");

                    var psiOpt = new ProcessStartInfo();
                    psiOpt.FileName = "/bin/bash";
                    // For example, on Debian 10 this runs install_nodejs.sh 18, and elsewhere
                    // install_nodejs.sh 20.
                    psiOpt.Arguments = $"-c \"{PLUGIN_BIN_DIR}/install_nodejs.sh {installVersion.Major}\"";
                    psiOpt.RedirectStandardOutput = true;
                    psiOpt.RedirectStandardError = true;
                    psiOpt.UseShellExecute = false;

                    var p = new Process();
                    p.OutputDataReceived += (s, e) =>
                    {
                        if (!String.IsNullOrEmpty(e?.Data))
                        {
                            Logger.LogInfo("install_nodejs: " + e.Data);
                        }
                    };
                    p.ErrorDataReceived += (s, e) =>
                    {
                        if (!String.IsNullOrEmpty(e?.Data))
                        {
                            Logger.LogInfo("install_nodejs: stdout: " + e.Data);
                        }
                    };
                    p.StartInfo = psiOpt;

                    p.Start();
                    // The asynchronous reads start before WaitForExit so that both pipes keep
                    // draining while the script runs.
                    p.BeginOutputReadLine();
                    p.BeginErrorReadLine();
                    p.WaitForExit();

                    if (p.ExitCode == 0)
                    {
                        Logger.LogInfo($"Node.js version {installVersion.Major}.x installed successfully.");
                    }
                    else
                    {
                        Logger.LogError($"Node.js version {installVersion.Major}.x installation exited with code {p.ExitCode}.");
                    }
                }
                else  // Run Node.js installer
                {
                    InstallationStep = EInstallationStep.NodeJsDownload;

                    string installVersion = INSTALL_WINDOWS_NODEJS_VERSION;
                    // For example, version 20.18.0 gives node-v20.18.0-x64.msi, fetched from the
                    // matching dist folder on nodejs.org.
                    string installFile = "node-v" + installVersion + "-x64.msi";

                    // WebClient.DownloadFile needs backward slash
                    string installFileTempRelativeWin = "Temp\\" + installFile;

                    string downloadUrl = "https://nodejs.org/dist/v" + installVersion + "/" + installFile;
                    if (!Directory.Exists("./Temp"))
                    {
                        Directory.CreateDirectory("./Temp");
                    }

                    Logger.LogInfo("Downloading Node.js installer version " + installVersion);

                    using (var client = new WebClient())
                    {
                        // The relative destination resolves against the current directory, which
                        // is the same ./Temp folder created above.
                        client.DownloadFile(downloadUrl, installFileTempRelativeWin);
                    }

                    InstallationStep = EInstallationStep.NodeJsInstall;

                    Logger.LogInfo("Installing Node.js version " + installVersion);

                    var psiOpt = new ProcessStartInfo();
                    psiOpt.FileName = "msiexec";
                    // /quiet suppresses the installer UI, and the installer's own log goes to
                    // Temp\msiexec_nodejs.log.
                    psiOpt.Arguments = "/i " + installFileTempRelativeWin + " /quiet /log Temp\\msiexec_nodejs.log";
                    psiOpt.RedirectStandardOutput = true;
                    psiOpt.UseShellExecute = false;

                    var pProcess = new Process();
                    pProcess.StartInfo = psiOpt;

                    pProcess.Start();
                    pProcess.WaitForExit();

                    string line;
                    while ((line = pProcess.StandardOutput.ReadLine()) != null)
                    {
                        Logger.LogInfo(line);
                    }

                    if (pProcess.ExitCode == 0)
                    {
                        Logger.LogInfo("Node.js version " + installVersion + " installed successfully.");
                    }
                    else
                    {
                        Logger.LogError($"Node.js version {installVersion} installation exited with code {pProcess.ExitCode}.");
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// Defaults to 20.0. Only Debian or Raspbian with VERSION_ID 10 or lower lowers it to 18.0;
        /// Windows, other distributions and unparsable IDs keep 20.0.
        /// </summary>
        private static Version GetMinimumNodeJsVersion()
        {
            // Find the current OS version (see install_nodejs.sh)
            Version nodeVersion = new Version(20, 0);

            if (!Utils.IsRunningOnWindows())
            {
                string linuxVersionId = GetLinuxDebianVersionId();
                if (linuxVersionId != null)
                {
                    // linuxVersionId is like 10 for Debian Buster, or 13 for Debian Trixie, might also be in the form 10.8
                    // $ cat /etc/os-release 
                    // PRETTY_NAME="Debian GNU/Linux 13 (trixie)"
                    // NAME="Debian GNU/Linux"
                    // VERSION_ID="13"
                    // VERSION="13 (trixie)"
                    // VERSION_CODENAME=trixie
                    // DEBIAN_VERSION_FULL=13.2
                    // ID=debian
                    // HOME_URL="https://www.debian.org/"
                    // SUPPORT_URL="https://www.debian.org/support"
                    // BUG_REPORT_URL="https://bugs.debian.org/"

                    // Let's simplify the full version
                    if (linuxVersionId.Contains("."))
                    {
                        // For example, "10.8" becomes "10".
                        linuxVersionId = linuxVersionId.Substring(0, linuxVersionId.IndexOf("."));
                    }

                    // An ID that is still not an integer after trimming leaves the 20.0 default.
                    if (int.TryParse(linuxVersionId, out int versionId))
                    {
                        if (versionId <= 10) // Debian Buster
                        {
                            Logger.LogInfo("Debian Buster or older OS version detected. Maximum Node.js version supported is 18.x");
                            nodeVersion = new Version(18, 0); 
                        }
                    }
                }
            }

            return nodeVersion;
        }

        /// <summary>
        /// Returns VERSION_ID from /etc/os-release only when ID is debian or raspbian, ignoring
        /// case; otherwise, or when the file is missing, it returns null.
        /// </summary>
        private static string GetLinuxDebianVersionId()
        {
            string versionId = null;
            try
            {
                if (File.Exists("/etc/os-release"))
                {
                    string versionIdLine = null;
                    string distroIdLine = null;
                    foreach (var line in File.ReadLines("/etc/os-release"))
                    {
                        if (line.StartsWith("VERSION_ID="))
                        {
                            // Takes the text after the first '=' and strips quotes, so
                            // VERSION_ID="13" gives 13; if the key repeats, the last line wins.
                            versionIdLine = line.Split('=')[1].Trim('"');
                        }
                        // The "ID=" prefix does not match VERSION_ID= or ID_LIKE= lines, because
                        // the '=' must follow ID directly.
                        if (line.StartsWith("ID="))
                        {
                            distroIdLine = line.Split('=')[1].Trim('"');
                        }
                    }
                    // Make sure it's actually Debian - e.g. Ubuntu is not compatible with nodesources
                    if (distroIdLine?.ToLower() == "debian" || distroIdLine?.ToLower() == "raspbian")
                    {
                        versionId = versionIdLine;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
            return versionId;
        }

        private void CreateFirewallRule()
        {
            try
            {
                if (Utils.IsRunningOnWindows())
                {
                    // The rule is tied to node.exe in the fixed Program Files path, not to
                    // wherever node was found on Path.
                    string nodeProgram = GetNodeJsWindowsPath() + "\\node.exe"; 

                    Logger.LogInfo("Adding a Windows Firewall rule for Zigbee2MQTT Front-end");
                    WindowsFirewallUtility.AddRuleForTcp("Zigbee2MQTT", nodeProgram);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// Runs the platform install script with Z2M_VERSION as its argument and returns true only
        /// on exit code 0; any exception returns false.
        /// </summary>
        private bool DownloadAndInstallZ2M()
        {
            try
            {
                InstallationStep = EInstallationStep.Z2MInstall;

                Logger.LogInfo("Installing Zigbee2MQTT " + Z2M_VERSION);

                ProcessStartInfo psiOpt = new ProcessStartInfo();
                if (!Utils.IsRunningOnWindows())
                {
                    // Make sure the file has the rights so that the execution will succeed
                    ChangeLinuxFileAccessRights($"{PLUGIN_BIN_DIR}/install_z2m.sh", "755");

                    psiOpt.FileName = "/bin/bash";
                    // The chmod above is best-effort; the script is run even if that call failed.
                    psiOpt.Arguments = $"-c \"sudo {PLUGIN_BIN_DIR}/install_z2m.sh {Z2M_VERSION}\"";
                }
                else
                {
                    // Use full path to file to avoid a "file not found" error
                    string installScriptPath = Path.GetFullPath($"{PLUGIN_BIN_DIR}/install_z2m.bat");
                    psiOpt.FileName = "cmd.exe";
                    psiOpt.Arguments = $"/C \"{installScriptPath}\" {Z2M_VERSION}";
                }

                psiOpt.RedirectStandardOutput = true;
                psiOpt.RedirectStandardError = true;
                psiOpt.UseShellExecute = false;

                var p = new Process();
                p.OutputDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                    {
                        Logger.LogInfo("install_z2m: " + e.Data);
                    }
                };
                // Lines starting with "npm WARN deprecated", in any case, are logged at Debug;
                // every other stderr line is logged at Error.
                p.ErrorDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                    {
                        // Many npm packages are deprecated, generating warnings.
                        if (e.Data.StartsWith("npm WARN deprecated", StringComparison.CurrentCultureIgnoreCase))
                        {
                            Logger.LogDebug("install_z2m: " + e.Data);
                        }
                        else
                        {
                            Logger.LogError("install_z2m: " + e.Data);
                        }
                    }
                };
                p.StartInfo = psiOpt;

                p.Start();
                p.BeginOutputReadLine();
                p.BeginErrorReadLine();
                // The parameterless WaitForExit also waits for the asynchronous output handlers to
                // finish, so all script lines are logged before the exit code.
                p.WaitForExit();

                // A non-zero exit is logged, and CheckInstallation then does not record the version.
                Logger.LogInfo($"Z2M installation script returned with exit code: {p.ExitCode}");
                return p.ExitCode == 0;
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
                return false;
            }
        }

        // Used to change a file right on linux
        private static void ChangeLinuxFileAccessRights(string filePath, string accessRights)
        {
            // Errors are logged and swallowed, so the caller continues as if the permission change
            // had succeeded.
            try
            {
                Logger.LogInfo("Set file access rights for " + filePath + " to " + accessRights);

                // For example, "sudo chmod 755 ./bin/ZigbeePlus/install_z2m.sh", run inside bash
                // -c.
                var command = $"sudo chmod {accessRights} {filePath}";

                var p = new Process();
                p.StartInfo.FileName = "/bin/bash";
                p.StartInfo.Arguments = "-c \"" + command + "\"";
                p.StartInfo.RedirectStandardOutput = true;
                p.StartInfo.RedirectStandardError = true;
                p.StartInfo.UseShellExecute = false;

                p.Start();

                // To avoid deadlocks, always read the output stream first and then wait.  
                do
                {
                    // Wait for the process to exit or check back in 200ms.
                    p.WaitForExit(200);

                    // Gets all the available output.
                    string line;
                    // ReadLine returns null only at end of stream, so this loop keeps reading
                    // until chmod closes its stdout.
                    while ((line = p.StandardOutput.ReadLine()) != null)
                    {
                        Logger.LogInfo("chmod: " + line);
                    }

                } while (!p.HasExited);

                // Stderr is read only after exit and logged at Info level.
                var result = p.StandardError.ReadToEnd();
                if (!string.IsNullOrEmpty(result))
                {
                    Logger.LogInfo("chmod:" + result);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// Queries WMI for processes whose ParentProcessID is the shell's PID. If a child exits
        /// before GetProcessById runs, the resulting exception propagates to Start's catch.
        /// </summary>
        public static IEnumerable<Process> GetChildWindowsProcesses(Process process)
        {
            List<Process> children = new();
            ManagementObjectSearcher searcher = new($"Select * From Win32_Process Where ParentProcessID={process.Id}");
            foreach (ManagementObject mo in searcher.Get())
            {
                children.Add(Process.GetProcessById(Convert.ToInt32(mo["ProcessID"])));
            }
            return children;
        }

        /// <summary>
        /// Scans every numeric /proc entry and reads its status file; processes whose PPid equals
        /// the given PID are returned.
        /// </summary>
        public static IEnumerable<Process> GetChildLinuxProcesses(Process process)
        {
            List<Process> children = new List<Process>();

            // Check the process id in every /proc/[id] folders
            string[] dirs;
            dirs = Directory.GetDirectories("/proc");
            foreach (var p in dirs)
            {
                // Process directories only have a number as the folder name, e.g. "/proc/123"
                int pid;
                // Non-numeric entries such as self or sys are skipped.
                bool isPid = int.TryParse(Path.GetFileName(p), out pid);
                if (isPid)
                {
                    try
                    {
                        // Read and scan the process status file for the parent p id
                        foreach (var line in File.ReadAllLines(Path.Combine(p, "status")))
                        {
                            // e.g. "PPid:    2263"
                            if (line.StartsWith("PPid:"))
                            {
                                // "PPid:    2263" becomes "    2263" after Substring(5), then 2263
                                // after Trim. The loop then stops, since each status file has one
                                // PPid line.
                                int ppid = int.Parse(line.Substring(5).Trim());
                                if (ppid == process.Id)
                                {
                                    children.Add(Process.GetProcessById(pid));
                                }
                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Process could have exited
                        Logger.LogDebug("Error: " + ex.Message);
                        // e.g.
                        // Error: Could not find file "/proc/16/status"
                        // Error: Could not find file "/proc/25/status"
                    }
                }
            }

            return children;
        }

        /// <summary>
        /// Sends SIGINT through sudo kill, then polls HasExited every 200 ms for timeout/200
        /// rounds; 20000 ms gives 100 polls, about 20 s. Returns 0 when the process exited and -1
        /// on timeout.
        /// </summary>
        private static int StopLinuxProcess(Process process, int timeout)
        {
            Logger.LogDebug("Sending Ctrl+C to Node process");

            ProcessStartInfo psiOpt = new ProcessStartInfo("sudo", "kill -s SIGINT " + process.Id.ToString());
            psiOpt.UseShellExecute = true;
            // The null-conditional operator covers Process.Start returning null.
            Process.Start(psiOpt)?.WaitForExit();

            // Wait for process to exit
            int timer = 0;
            while (!process.HasExited && timer < timeout / 200)
            {
                Thread.Sleep(200);
                timer++;
            }

            if (process.HasExited)
            {
                Logger.LogDebug($"Process {process.ProcessName}:{process.Id} successfully exited.");
                return 0;
            }
            else
            {
                Logger.LogDebug($"Timed out ({timeout / 1000}s) waiting for process {process.ProcessName}:{process.Id} to exit");
                return -1;
            }
        }

        /// <summary>
        /// Ignores Ctrl+C in this process, sends CTRL_C_EVENT to process group 0, then waits up to
        /// timeout ms. The finally block restores Ctrl+C handling, even on the early failure
        /// return.
        /// </summary>
        private static int StopWindowsProcess(Process process, int timeout)
        {
            // Disable Ctrl-C handling for this process to avoid executing our own StopProcess(), which is what would happen if HomeSeer was closed with Ctrl+C.
            SetConsoleCtrlHandler(null, true);

            try
            {
                // For some reason the plugin intent is able to send Ctrl+C to child process...
                if (!GenerateConsoleCtrlEvent(CTRL_C_EVENT, 0))
                {
                    Logger.LogDebug("Failed sending Ctrl+C to Node process");

                    return -1;
                }

                Logger.LogDebug("Successfully sent Ctrl+C to Node process");

                // WaitForExit(timeout) returns false when the process is still running after the
                // timeout.
                if (process.WaitForExit(timeout))
                {
                    Logger.LogDebug($"Process {process.ProcessName}:{process.Id} successfully exited.");
                    return 0;
                }
                else
                {
                    Logger.LogDebug($"Timed out ({timeout / 1000}s) waiting for process {process.ProcessName}:{process.Id} to exit");
                    return -1;
                }
            }
            finally
            {
                // Restore Ctrl-C handling
                SetConsoleCtrlHandler(null, false);
            }
        }


        #endregion Methods
    }
}
