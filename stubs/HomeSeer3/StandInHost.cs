// Stand-in for the HomeSeer HS3 host program: in the plug-in's process it keeps devices and INI files (./Config), prints the log, runs InitIO, then takes typed commands.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Threading;
using System.Web;
using HomeSeerAPI;
using Scheduler.Classes;

namespace HomeSeer3.StandIn
{
    public partial class StandInHost : IHSApplication, IAppCallbackAPI
    {
        public static StandInHost Current { get; private set; }
        /// <summary>The user rights of the typed commands: admin (2) and local (4); guest (1) and normal (8) are the users that admin pages refuse.</summary>
        const int AdminRights = 6;
        public static readonly string ConfigFolder = Path.Combine(Environment.CurrentDirectory, "Config");
        static readonly string DevicesFile = Path.Combine(ConfigFolder, "devices.bin");

        public IPlugInAPI Plugin { get; }
        public string PluginName { get; private set; } = "";
        public string Instance { get; private set; } = "";
        public bool Stopped { get; private set; }
        public event EventHandler Stopping;

        public readonly SortedDictionary<int, DeviceClass> Devices = new SortedDictionary<int, DeviceClass>();
        public readonly List<IPlugInAPI.strTrigActInfo> Triggers = new List<IPlugInAPI.strTrigActInfo>();
        public readonly List<IPlugInAPI.strTrigActInfo> FiredTriggers = new List<IPlugInAPI.strTrigActInfo>();
        int lastUID;
        public int NextUID => lastUID + 1;
        readonly object gate = new object();

        StandInHost(object plugin)
        {
            Plugin = (IPlugInAPI)plugin;
            if (File.Exists(DevicesFile))
                using (var file = File.OpenRead(DevicesFile))
                    foreach (var dv in (List<DeviceClass>)new BinaryFormatter().Deserialize(file)) Devices[dv.Ref[this]] = dv;
        }

        /// <summary>The plug-in's first client connecting makes the host for its client object; the second finds it.</summary>
        public static StandInHost Start(object plugin)
        {
            lock (typeof(StandInHost))
                if (Current == null || Current.Stopped || (plugin != null && Current.Plugin != plugin)) Current = new StandInHost(plugin);
            return Current;
        }

        public double APIVersion => 3;

        /// <summary>The plug-in registers: the host initialises it and then reads commands from standard input.</summary>
        public string Connect(string plugName, string instance)
        {
            PluginName = plugName;
            Instance = instance ?? "";
            // As HomeSeer does, InitIO comes after Connect has returned to the plug-in, which may first finish its own setup.
            new Thread(() =>
            {
                Thread.Sleep(500);
                Console.WriteLine($"Host: plug-in {plugName} connected; InitIO: {Plugin.InitIO("")}");
                Initialized = true;
                if (!BesideHost) ReadCommands();
            }) { IsBackground = true }.Start();
            return "";
        }

        void ReadCommands()
        {
            string line;
            while (!Stopped && (line = Console.In.ReadLine()) != null)
                if (line.Trim() != "") Console.Write(Execute(line));
        }

        /// <summary>Runs one typed command (see ../../README.md) and returns what it prints.</summary>
        public string Execute(string line)
        {
            var words = line.Trim().Split(new[] { ' ' }, 3, StringSplitOptions.RemoveEmptyEntries);
            string Arg(int i) => words.Length > i ? words[i] : "";
            int Number(int i) => int.TryParse(Arg(i), out var n) ? n : 0;
            var o = new StringBuilder();
            try
            {
                switch (words[0].ToLowerInvariant())
                {
                    case "devices":
                        foreach (var dv in Devices.Values.ToList())
                            o.AppendLine($"{dv.Ref[this]}\t{dv.Name[this]}\t{dv.Value}\t{dv.StatusText()}");
                        break;
                    case "set":
                        if (!double.TryParse(Arg(2), out var value) || !Devices.ContainsKey(Number(1))) return "usage: set REF VALUE (REF a device)\n";
                        var pair = Device(Number(1)).VSPairs.FirstOrDefault(p => p.ControlStatus != ePairStatusControl.Status && p.Holds(value));
                        var control = new CAPI.CAPIControl
                        {
                            Ref = Number(1), ControlValue = value, Label = pair?.StatusText(value),
                            ControlType = pair?.Render ?? Enums.CAPIControlType.Values, ControlUse = pair?.ControlUse ?? ePairControlUse.Not_Specified,
                        };
                        o.AppendLine(CAPIControlHandler(control).ToString());
                        break;
                    case "setstring":
                        // A colour picker sends its colour as the control string of its own pair.
                        if (!Devices.ContainsKey(Number(1))) return "usage: setstring REF TEXT (REF a device)\n";
                        var picker = Device(Number(1)).VSPairs.FirstOrDefault(p => p.ControlStatus != ePairStatusControl.Status && p.Render == Enums.CAPIControlType.Color_Picker);
                        o.AppendLine(CAPIControlHandler(new CAPI.CAPIControl
                        {
                            Ref = Number(1), ControlString = Arg(2), ControlValue = picker?.Value ?? 0, Label = picker?.Status,
                            ControlType = picker?.Render ?? Enums.CAPIControlType.Values, ControlUse = picker?.ControlUse ?? ePairControlUse.Not_Specified,
                        }).ToString());
                        break;
                    case "poll":
                        var poll = Plugin.PollDevice(Number(1));
                        o.AppendLine($"{poll.Result} {poll.Value}");
                        break;
                    case "page":
                        o.AppendLine(Plugin.GetPagePlugin(Arg(1), "admin", AdminRights, Arg(2)));
                        break;
                    case "post":
                        o.AppendLine(Plugin.PostBackProc(Arg(1), Arg(2), "admin", AdminRights));
                        break;
                    case "config":
                        var isNew = !Devices.ContainsKey(Number(1));
                        if (isNew && !(Plugin.SupportsAddDevice() && Number(1) > 0)) return "no such device\n";
                        if (isNew) AddDevice(Number(1), "New Device");
                        o.AppendLine(Plugin.ConfigDevice(Number(1), "admin", AdminRights, isNew));
                        break;
                    case "configpost":
                        o.AppendLine(Plugin.ConfigDevicePost(Number(1), Arg(2), "admin", AdminRights).ToString());
                        break;
                    case "actions":
                        for (var i = 1; i <= Plugin.ActionCount(); i++) o.AppendLine($"{i}\t{((IPlugInAPI_ActionName)Plugin)[i]}");
                        break;
                    case "triggers":
                        for (var i = 1; i <= Plugin.TriggerCount; i++) o.AppendLine($"{i}\t{((IPlugInAPI_TriggerName)Plugin)[i]}");
                        break;
                    case "action":
                    case "trigger":
                        var isAction = words[0].ToLowerInvariant() == "action";
                        // The form shows the UID that the next posted action or trigger gets.
                        var info = new IPlugInAPI.strTrigActInfo { UID = NextUID, TANumber = Number(1) };
                        void ShowForm() => o.AppendLine($"UID {info.UID}: " + (isAction ? Plugin.ActionBuildUI("", info) : Plugin.TriggerBuildUI("", info)));
                        if (Arg(2) == "")
                        {
                            ShowForm();
                            break;
                        }
                        var post = HttpUtility.ParseQueryString(Arg(2));
                        var result = isAction ? Plugin.ActionProcessPostUI(post, info) : Plugin.TriggerProcessPostUI(post, info);
                        if (!string.IsNullOrEmpty(result.sResult)) { o.AppendLine(result.sResult); break; }
                        info.DataIn = result.DataOut;
                        // HomeSeer keeps the sub-action or sub-trigger that the plug-in's answer chose and shows
                        // its form; the rest of the data is then posted on that form.
                        if (result.TrigActInfo.SubTANumber != info.SubTANumber)
                        {
                            info.SubTANumber = result.TrigActInfo.SubTANumber;
                            // Shown with a suffix for its field names, the form fills the lists that the next post picks from.
                            if (isAction) Plugin.ActionBuildUI($"_{info.UID}", info); else Plugin.TriggerBuildUI($"_{info.UID}", info);
                            result = isAction ? Plugin.ActionProcessPostUI(post, info) : Plugin.TriggerProcessPostUI(post, info);
                            if (!string.IsNullOrEmpty(result.sResult)) { o.AppendLine(result.sResult); break; }
                            info.DataIn = result.DataOut;
                        }
                        // HomeSeer asks the plug-in whether it is configured and, until it is, shows the form again (the UID stays for it).
                        if (!(isAction ? Plugin.ActionConfigured(info) : ((IPlugInAPI_TriggerConfigured)Plugin)[info]))
                        {
                            ShowForm();
                            break;
                        }
                        Interlocked.Increment(ref lastUID);
                        if (isAction)
                            o.AppendLine($"action UID {info.UID}:{Plugin.ActionFormatUI(info)}\nHandleAction: {Plugin.HandleAction(info)}");
                        else
                        {
                            lock (gate) Triggers.Add(info);
                            o.AppendLine($"trigger UID {info.UID}:{Plugin.TriggerFormatUI(info)}");
                        }
                        break;
                    case "function":
                        // As a script's values, each typed word takes the type of its parameter in the plug-in's public method of that name.
                        var args = Arg(2) == "" ? new string[0] : Arg(2).Split(' ');
                        var parameters = Plugin.GetType().GetMethods().FirstOrDefault(m => m.Name == Arg(1))?.GetParameters() ?? new System.Reflection.ParameterInfo[0];
                        var returned = Plugin.PluginFunction(Arg(1), args.Select((a, i) => i < parameters.Length && typeof(IConvertible).IsAssignableFrom(parameters[i].ParameterType)
                            ? Convert.ChangeType(a, parameters[i].ParameterType, CultureInfo.InvariantCulture) : a).ToArray());
                        // A list prints its items, one a line (a dictionary's key and value).
                        if (returned is IDictionary dictionary) foreach (DictionaryEntry item in dictionary) o.AppendLine($"{item.Key}\t{item.Value}");
                        else if (returned is IEnumerable list && !(returned is string)) foreach (var item in list) o.AppendLine($"{item}");
                        else o.AppendLine($"{returned}");
                        break;
                    case "status":
                        var status = Plugin.InterfaceStatus();
                        o.AppendLine($"{status.intStatus} {status.sStatus}");
                        break;
                    case "quit":
                        Plugin.ShutdownIO();
                        Stopped = true;
                        Stopping?.Invoke(this, EventArgs.Empty);
                        break;
                    default:
                        o.AppendLine("commands: devices | set REF VALUE | setstring REF TEXT | poll REF | page NAME [QUERY] | post NAME DATA | config REF | configpost REF DATA | actions | triggers | action N [DATA] | trigger N [DATA] | function NAME [ARGS...] | status | quit");
                        break;
                }
            }
            catch (Exception ex)
            {
                o.AppendLine($"error: {ex.GetBaseException().Message}");
            }
            return o.ToString();
        }

        DeviceClass Device(int dvRef) => Devices.TryGetValue(dvRef, out var dv) ? dv : throw new ArgumentException($"no device {dvRef}");

        DeviceClass AddDevice(int dvRef, string name)
        {
            var dv = new DeviceClass();
            dv.Ref[this] = dvRef;
            dv.Name[this] = name;
            dv.Last_Change[this] = DateTime.Now;
            lock (gate) Devices[dvRef] = dv;
            return dv;
        }

        public int InterfaceVersion() => 3;
        public string Version() => "3.0.0.0";
        public eOSType GetOSType() => Environment.OSVersion.Platform == PlatformID.Unix ? eOSType.Linux : eOSType.Windows;
        public string GetAppPath() => Environment.CurrentDirectory;

        public void WriteLog(string logType, string message)
        {
            Console.WriteLine($"{DateTime.Now:HH:mm:ss} {logType}: {message}");
        }

        /// <summary>
        /// The colour argument is dropped in this stub, so the entry prints like any other log
        /// line; HomeSeer shows the entry in its log in that colour.
        /// </summary>
        public void WriteLogEx(string logType, string message, string color) => WriteLog(logType, message);
        /// <summary>
        /// In this stub nothing is registered and "" comes back, so no browser can reach the page;
        /// HomeSeer registers the link with its web server so that requests for it reach the
        /// plug-in's GetPagePlugin. Here, pages are reached only through the typed page and post
        /// commands.
        /// </summary>
        public string RegisterPage(string link, string plugName, string instance) => "";
        public void RegisterLink(WebPageDesc link) { if (link.PluginID != "") RegisterFeaturePage?.Invoke(link.PluginID, link.link, link.linktext); }

        /// <summary>
        /// In this stub pageName, excludeNavLinks, noHeader, excludeHeaderLinks and excludeTitle
        /// are ignored, and the header holds only the title and extraMeta; HomeSeer's header also
        /// brings its own navigation menu, styles and scripts unless the flags exclude them.
        /// </summary>
        public string GetPageHeader(string pageName, string title, string extraMeta, string onLoad, bool excludeNavLinks, bool noHeader,
            bool excludeHeaderLinks = false, bool excludeBody = false, bool excludeTitle = false)
            => $"<html><head><title>{HttpUtility.HtmlEncode(title)}</title>{extraMeta}</head>{(excludeBody ? "" : $"<body onload=\"{onLoad}\">")}";

        public string GetPageFooter(bool excludeBody = false) => excludeBody ? "</html>" : "</body></html>";
        Enums.HSEvent registeredEvents;
        public void RegisterEventCB(Enums.HSEvent evType, string plugName, string instance) => registeredEvents |= evType;

        public string GetINISetting(string section, string key, string defaultValue, string fileName = "")
        {
            var lines = IniLines(fileName);
            var at = IniFind(lines, section, key);
            return at < 0 ? defaultValue : lines[at].Substring(lines[at].IndexOf('=') + 1);
        }

        public void SaveINISetting(string section, string key, string value, string fileName = "")
        {
            lock (gate)
            {
                var lines = IniLines(fileName);
                var at = IniFind(lines, section, key);
                if (at >= 0) lines[at] = key + "=" + value;
                else
                {
                    var header = lines.FindIndex(l => l.Trim().Equals($"[{section}]", StringComparison.OrdinalIgnoreCase));
                    if (header < 0) { lines.Add($"[{section}]"); header = lines.Count - 1; }
                    var end = header + 1;
                    while (end < lines.Count && !lines[end].TrimStart().StartsWith("[")) end++;
                    lines.Insert(end, key + "=" + value);
                }
                Directory.CreateDirectory(ConfigFolder);
                File.WriteAllLines(IniPath(fileName), lines);
            }
        }

        static string IniPath(string fileName) => Path.Combine(ConfigFolder, fileName == "" ? "settings.ini" : fileName);
        static List<string> IniLines(string fileName) => File.Exists(IniPath(fileName)) ? File.ReadAllLines(IniPath(fileName)).ToList() : new List<string>();

        /// <summary>The line index of key=... in [section], or -1.</summary>
        static int IniFind(List<string> lines, string section, string key)
        {
            var inSection = false;
            for (var i = 0; i < lines.Count; i++)
            {
                var l = lines[i].Trim();
                if (l.StartsWith("[")) inSection = l.Equals($"[{section}]", StringComparison.OrdinalIgnoreCase);
                else if (inSection && l.Contains("=") && l.Substring(0, l.IndexOf('=')).Trim().Equals(key, StringComparison.OrdinalIgnoreCase)) return i;
            }
            return -1;
        }

        public DeviceClass GetDeviceByRef(int dvRef) => Devices.TryGetValue(dvRef, out var dv) ? dv : null;
        public object GetDeviceEnumerator() { lock (gate) return new clsDeviceEnumeration(Devices.Values); }
        /// <summary>As HomeSeer does, the reference of a deleted device is not given again.</summary>
        int lastRef;
        public int NewDeviceRef(string name)
        {
            lock (gate)
            {
                lastRef = Math.Max(lastRef, Devices.Count == 0 ? 0 : Devices.Keys.Max()) + 1;
                return AddDevice(lastRef, name).Ref[this];
            }
        }
        public bool DeleteDevice(int dvRef) { lock (gate) return Devices.Remove(dvRef); }
        public bool DeviceExistsRef(int dvRef) => Devices.ContainsKey(dvRef);

        /// <summary>
        /// Only the devices are written here, to devices.bin; triggers are kept only in memory and
        /// are gone after a restart. HomeSeer saves its events together with the devices.
        /// </summary>
        public void SaveEventsDevices()
        {
            lock (gate)
            {
                Directory.CreateDirectory(ConfigFolder);
                using (var file = File.Create(DevicesFile)) new BinaryFormatter().Serialize(file, Devices.Values.ToList());
            }
        }

        /// <summary>A ref that holds no device reads as 0 (its string as empty) and takes no value or string.</summary>
        public int DeviceValue(int dvRef) => (int)DeviceValueEx(dvRef);
        public double DeviceValueEx(int dvRef) => Devices.TryGetValue(dvRef, out var dv) ? dv.Value : 0;

        /// <summary>
        /// The trigger argument is ignored in this stub: no event runs on the change, and only a
        /// plug-in that registered VALUE_CHANGE hears of it. In HomeSeer, a change with trigger
        /// true also runs the events that the change triggers.
        /// </summary>
        public void SetDeviceValueByRef(int dvRef, double value, bool trigger)
        {
            if (!Devices.TryGetValue(dvRef, out var dv)) return;
            var old = dv.Value;
            dv.Value = value;
            dv.Last_Change[this] = DateTime.Now;
            Console.WriteLine($"Host: device {dvRef} {dv.Name[this]} = {value} ({dv.StatusText()})");
            // A plug-in that registered for value changes hears of each one.
            if (old != value && (registeredEvents & Enums.HSEvent.VALUE_CHANGE) != 0)
                Plugin.HSEvent(Enums.HSEvent.VALUE_CHANGE, new object[] { Enums.HSEvent.VALUE_CHANGE, dv.Address[this], value, old, dvRef });
        }

        public string DeviceString(int dvRef) => Devices.TryGetValue(dvRef, out var dv) ? dv.DeviceString : "";
        public void SetDeviceString(int dvRef, string text, bool reset) { if (Devices.TryGetValue(dvRef, out var dv)) dv.DeviceString = text ?? ""; }

        public bool DeviceVSP_AddPair(int dvRef, VSVGPairs.VSPair pair) { Device(dvRef).VSPairs.Add(pair); return true; }
        public bool DeviceVSP_ClearAll(int dvRef, bool trueConfirm) { if (trueConfirm) Device(dvRef).VSPairs.Clear(); return trueConfirm; }
        public bool DeviceVSP_ClearBoth(int dvRef, double value) => Device(dvRef).VSPairs.RemoveAll(p => p.ControlStatus == ePairStatusControl.Both && p.Holds(value)) > 0;
        public bool DeviceVGP_AddPair(int dvRef, VSVGPairs.VGPair pair) { Device(dvRef).VGPairs.Add(pair); return true; }
        public bool DeviceVGP_ClearAll(int dvRef, bool trueConfirm) { if (trueConfirm) Device(dvRef).VGPairs.Clear(); return trueConfirm; }

        /// <summary>One control for each control pair of the device, valued as the pair (a range at its start).</summary>
        public CAPI.CAPIControl[] CAPIGetControl(int dvRef)
            => Device(dvRef).VSPairs.Where(p => p.ControlStatus != ePairStatusControl.Status).Select(p => new CAPI.CAPIControl
            {
                Ref = dvRef, Label = p.PairType == VSVGPairs.VSVGPairType.Range ? p.RangeStatusPrefix.Trim() : p.Status, ControlType = p.Render, ControlUse = p.ControlUse,
                ControlValue = p.PairType == VSVGPairs.VSVGPairType.Range ? p.RangeStart : p.Value,
                Range = p.PairType == VSVGPairs.VSVGPairType.Range ? new CAPI.CAPIControl.clsValueRange { RangeStart = p.RangeStart, RangeEnd = p.RangeEnd } : null,
            }).ToArray();

        /// <summary>HomeSeer hands a device control to the plug-in that owns the device, and sets a device that no plug-in owns itself.</summary>
        public CAPI.CAPIControlResponse CAPIControlHandler(CAPI.CAPIControl control)
        {
            if (Device(control.Ref).Interface[this] != PluginName) SetDeviceValueByRef(control.Ref, control.ControlValue, true);
            else Plugin.SetIOMulti(new List<CAPI.CAPIControl> { control });
            // In this stub the answer is All_Success for every control; it does not depend on the
            // device or on what SetIOMulti did.
            return CAPI.CAPIControlResponse.All_Success;
        }

        public IPlugInAPI.strTrigActInfo[] GetTriggers(string plugName)
        {
            lock (gate) return plugName == PluginName ? Triggers.ToArray() : new IPlugInAPI.strTrigActInfo[0];
        }

        public void TriggerFire(string plugName, IPlugInAPI.strTrigActInfo trigInfo)
        {
            // In this stub the firing is only recorded and printed; HomeSeer runs the actions of
            // the events that use this trigger.
            lock (gate) FiredTriggers.Add(trigInfo);
            Console.WriteLine($"Host: trigger fired: {plugName} trigger {trigInfo.TANumber} UID {trigInfo.UID}");
        }
    }
}
