// Stand-in for the HomeSeer HS4 host program: keeps devices, INI files and pages for one plug-in in this process and takes typed commands.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Logging;
using Newtonsoft.Json;

namespace HomeSeer.PluginSdk
{
    /// <summary>
    /// The stand-in HomeSeer for one plug-in. Devices live in memory, INI files under Config/ in
    /// the current folder, the log goes to standard output. Parts add commands with AddCommand.
    /// </summary>
    public partial class HsHost : IHsController
    {
        private static Dictionary<string, Func<HsHost, string, string>> _commands;
        private readonly object _lock = new object();
        /// <summary>
        /// Devices and features share this one map keyed by ref, and it lasts only as long as the
        /// process. HomeSeer keeps them in its database across restarts.
        /// </summary>
        private readonly SortedDictionary<int, AbstractHsDevice> _devices = new SortedDictionary<int, AbstractHsDevice>();
        private readonly Dictionary<string, string> _featurePages = new Dictionary<string, string>();
        private int _nextRef = 1;

        public AbstractPlugin Plugin { get; }
        public TextWriter Out { get; private set; } = Console.Out;

        public HsHost(AbstractPlugin plugin) { Plugin = plugin; }

        /// <summary>Adds a typed command: its name and what it does with the rest of the line; the returned text is printed.</summary>
        public static bool AddCommand(string name, Func<HsHost, string, string> command)
        {
            if (_commands == null) _commands = new Dictionary<string, Func<HsHost, string, string>>();
            _commands[name] = command;
            return true;
        }

        /// <summary>Reads one command a line until "quit" or the end of input, printing each answer.</summary>
        public void Run(TextReader input, TextWriter output)
        {
            Out = output;
            string line;
            while (true)
            {
                output.Write("> ");
                output.Flush();
                if ((line = input.ReadLine()) == null || line.Trim() == "quit") break;
                if (line.Trim().Length == 0) continue;
                string answer;
                try { answer = Execute(line.Trim()); }
                catch (Exception ex) { answer = "error: " + (ex.InnerException ?? ex).Message; }
                if (!string.IsNullOrEmpty(answer)) output.WriteLine(answer);
            }
            Plugin.ShutdownIO();
            ShutdownLegacyPlugins();
            output.WriteLine("plug-in shut down");
            output.Flush();
        }

        /// <summary>Runs one typed command and returns what the plug-in answered.</summary>
        public string Execute(string line)
        {
            string[] parts = line.Split(new[] { ' ' }, 2);
            string word = parts[0], rest = parts.Length > 1 ? parts[1].Trim() : "";
            string[] args = rest.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            switch (word)
            {
                case "devices":
                    return ListDevices();
                case "set":
                    Plugin.SetIOMulti(new List<ControlEvent> { new ControlEvent(int.Parse(args[0])) { ControlValue = double.Parse(args[1]) } });
                    return "";
                case "page":
                    return Page(args[0]);
                case "post":
                    return Plugin.PostBackProc(args[0], args.Length > 1 ? args[1] : "", "admin", 0);
                case "config":
                    string json = Plugin.GetJuiDeviceConfigPage(int.Parse(args[0]));
                    return json.StartsWith("{") ? Show(HomeSeer.Jui.Views.Page.FromJsonString(json)) : json;
                case "configpost":
                    return SaveConfig(int.Parse(args[0]), args.Length > 1 ? args[1] : "") ? "saved" : "refused";
                case "settings":
                    return string.Join(Environment.NewLine, Plugin.GetJuiSettingsPages().Where(p => p != null).Select(Show));
                case "setting":
                    return Plugin.SaveJuiSettingsView(args[0], args.Length > 1 ? args[1] : "") ? "saved" : "refused";
                case "function":
                    string[] fargs = rest.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                    return Show(Plugin.PluginFunction(fargs[0], fargs.Skip(1).Cast<object>().ToArray()));
                case "status":
                    PluginStatus s = Plugin.OnStatusCheck();
                    return s.Status + (s.StatusText == "" ? "" : ": " + s.StatusText);
            }
            if (_commands != null && _commands.TryGetValue(word, out var command)) return command(this, rest);
            return "error: unknown command " + word;
        }

        private static string Show(object result) =>
            result == null ? "" : result as string ?? JsonConvert.SerializeObject(result);

        private string ListDevices()
        {
            lock (_lock)
            {
                var lines = new List<string>();
                foreach (HsDevice d in _devices.Values.OfType<HsDevice>())
                {
                    lines.Add($"{d.Ref} {d.Name}");
                    foreach (HsFeature f in d.Features)
                        lines.Add($"  {f.Ref} {f.Name} = {f.Value} {f.DisplayedStatus}");
                }
                return lines.Count == 0 ? "no devices" : string.Join(Environment.NewLine, lines);
            }
        }

        private static string Show(Page page) =>
            string.Join(Environment.NewLine, new[] { $"{page.Id}: {page.Name}" }.Concat(page.AllViews.Select(v => $"  {v.Id} ({v.Name}) = {v.GetStringValue()}")));

        /// <summary>Changes views of the device's config page from url-encoded ID=VALUE pairs and hands the changed views to the plug-in.</summary>
        private bool SaveConfig(int deviceRef, string data)
        {
            Page page = HomeSeer.Jui.Views.Page.FromJsonString(Plugin.GetJuiDeviceConfigPage(deviceRef));
            var delta = new Page { Id = page.Id, Name = page.Name };
            foreach (string pair in data.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] kv = pair.Split(new[] { '=' }, 2).Select(x => Uri.UnescapeDataString(x.Replace('+', ' '))).ToArray();
                AbstractView view = page.AllViews.FirstOrDefault(v => v.Id == kv[0]) ?? throw new KeyNotFoundException("no view " + kv[0]);
                delta.AddView(view.WithStringValue(kv.Length > 1 ? kv[1] : ""));
            }
            return Plugin.SaveJuiDeviceConfigPage(delta.ToJsonString(), deviceRef);
        }

        /// <summary>A registered page from html/&lt;plug-in id&gt;/, its {{plugin_function 'ID' 'NAME' ['ARG',...]}} calls filled by the plug-in.</summary>
        private string Page(string name)
        {
            if (!_featurePages.ContainsKey(name)) return "error: page not registered: " + name;
            string html = File.ReadAllText(Path.Combine(GetAppPath(), "html", Plugin.Id, name));
            return Regex.Replace(html, @"\{\{\s*plugin_function\s+'([^']*)'\s+'([^']*)'\s*\[(.*?)\]\s*\}\}", m =>
            {
                if (m.Groups[1].Value != Plugin.Id) return "error: unknown plug-in " + m.Groups[1].Value;
                object[] fargs = Regex.Matches(m.Groups[3].Value, "'([^']*)'").Cast<Match>().Select(a => (object)a.Groups[1].Value).ToArray();
                return Show(Plugin.PluginFunction(m.Groups[2].Value, fargs));
            });
        }

        // ---- INI files, under Config/ in the current folder; saving "" removes the key.

        private string IniPath(string fileName) => Path.Combine(GetAppPath(), "Config", fileName == "" ? "settings.ini" : fileName);

        private List<KeyValuePair<string, Dictionary<string, string>>> ReadIni(string fileName)
        {
            var sections = new List<KeyValuePair<string, Dictionary<string, string>>>();
            string path = IniPath(fileName);
            if (!File.Exists(path)) return sections;
            Dictionary<string, string> current = null;
            foreach (string raw in File.ReadAllLines(path))
            {
                string l = raw.Trim();
                if (l.StartsWith("[") && l.EndsWith("]"))
                {
                    current = new Dictionary<string, string>();
                    sections.Add(new KeyValuePair<string, Dictionary<string, string>>(l.Substring(1, l.Length - 2), current));
                }
                else if (current != null && l.Contains("="))
                {
                    int i = l.IndexOf('=');
                    current[l.Substring(0, i)] = l.Substring(i + 1);
                }
            }
            return sections;
        }

        public string GetINISetting(string section, string key, string defaultVal, string fileName = "")
        {
            lock (_lock)
            {
                var s = ReadIni(fileName).FirstOrDefault(p => p.Key == section).Value;
                return s != null && s.TryGetValue(key, out string v) ? v : defaultVal;
            }
        }

        public Dictionary<string, string> GetIniSection(string section, string fileName)
        {
            lock (_lock)
                return ReadIni(fileName).FirstOrDefault(p => p.Key == section).Value ?? new Dictionary<string, string>();
        }

        public void SaveINISetting(string section, string key, string value, string fileName)
        {
            lock (_lock)
            {
                var sections = ReadIni(fileName);
                var s = sections.FirstOrDefault(p => p.Key == section).Value;
                if (s == null)
                {
                    s = new Dictionary<string, string>();
                    sections.Add(new KeyValuePair<string, Dictionary<string, string>>(section, s));
                }
                if (string.IsNullOrEmpty(value)) s.Remove(key); else s[key] = value;
                Directory.CreateDirectory(Path.GetDirectoryName(IniPath(fileName)));
                File.WriteAllLines(IniPath(fileName), sections.SelectMany(p =>
                    new[] { "[" + p.Key + "]" }.Concat(p.Value.Select(kv => kv.Key + "=" + kv.Value))));
            }
        }

        // ---- log, pages, host information

        public void WriteLog(ELogType logType, string message, string pluginName, string color = "")
        {
            // In this stub the color argument is ignored and each entry is written to Out, not to
            // HomeSeer's log.
            lock (_lock) { Out.WriteLine($"[{logType}] {pluginName}: {message}"); Out.Flush(); }
        }

        /// <summary>
        /// In this stub the plug-in id is ignored, so pages are keyed by file name alone. HomeSeer
        /// registers each page under the plug-in that owns it.
        /// </summary>
        public void RegisterFeaturePage(string pluginId, string pageFilename, string linkText) => _featurePages[pageFilename] = linkText;

        public void UnregisterFeaturePage(string pluginId, string pageFilename) => _featurePages.Remove(pageFilename);

        /// <summary>
        /// In this stub this gives the current working folder, where HomeSeer gives the folder it
        /// is installed in.
        /// </summary>
        public string GetAppPath() => Directory.GetCurrentDirectory();

        /// <summary>
        /// In this stub this always gives the loopback address, where HomeSeer gives the address of
        /// the machine it runs on.
        /// </summary>
        public string GetIpAddress() => "127.0.0.1";

        // ---- devices and features

        public List<int> GetRefsByInterface(string interfaceName, bool deviceOnly = false)
        {
            lock (_lock)
                return _devices.Values.Where(d => d.Interface == interfaceName && (!deviceOnly || d is HsDevice)).Select(d => d.Ref).ToList();
        }

        public bool IsRefDevice(int devOrFeatRef)
        {
            lock (_lock) return _devices.TryGetValue(devOrFeatRef, out var d) && d is HsDevice;
        }

        public HsDevice GetDeviceByRef(int devRef)
        {
            lock (_lock) return _devices.TryGetValue(devRef, out var d) ? d as HsDevice : LegacyDevice(devRef);
        }

        /// <summary>
        /// In this stub both calls return the device with its features list filled. HomeSeer fills
        /// that list only for GetDeviceWithFeaturesByRef.
        /// </summary>
        public HsDevice GetDeviceWithFeaturesByRef(int devRef) => GetDeviceByRef(devRef);

        public HsFeature GetFeatureByRef(int featRef)
        {
            lock (_lock) return _devices.TryGetValue(featRef, out var d) ? d as HsFeature : null;
        }

        private AbstractHsDevice Get(int devOrFeatRef)
        {
            lock (_lock)
                return _devices.TryGetValue(devOrFeatRef, out var d) ? d : LegacyDevice(devOrFeatRef) ?? throw new KeyNotFoundException("no device or feature " + devOrFeatRef);
        }

        public object GetPropertyByRef(int devOrFeatRef, EProperty property)
        {
            AbstractHsDevice d = Get(devOrFeatRef);
            switch (property)
            {
                case EProperty.Name: return d.Name;
                case EProperty.Location: return d.Location;
                case EProperty.Location2: return d.Location2;
                case EProperty.Interface: return d.Interface;
                case EProperty.Status: return d is HsFeature f ? f.DisplayedStatus : d.Status;
                case EProperty.PlugExtraData: return d.PlugExtraData;
                case EProperty.DeviceType: return d.TypeInfo;
            }
            // Only the seven properties above can be read in this stub, and any other throws.
            // HomeSeer also returns the rest of its properties.
            throw new NotSupportedException("property " + property);
        }

        public void UpdatePropertyByRef(int devOrFeatRef, EProperty property, object value)
        {
            AbstractHsDevice d = Get(devOrFeatRef);
            lock (_lock)
            {
                switch (property)
                {
                    case EProperty.Name: d.Name = (string)value; break;
                    case EProperty.Location: d.Location = (string)value; break;
                    case EProperty.Location2: d.Location2 = (string)value; break;
                    case EProperty.Interface: d.Interface = (string)value; break;
                    case EProperty.Status: d.Status = (string)value; break;
                    case EProperty.PlugExtraData: d.PlugExtraData = (PlugExtraData)value; break;
                    case EProperty.DeviceType: d.TypeInfo = (Devices.Identification.TypeInfo)value; break;
                    case EProperty.AdditionalStatusData: d.AdditionalStatusData = (List<string>)value; break;
                    // Only the eight properties above can be changed in this stub, and any other
                    // throws, unlike HomeSeer.
                    default: throw new NotSupportedException("property " + property);
                }
            }
        }

        public int CreateDevice(NewDeviceData deviceData)
        {
            lock (_lock)
            {
                HsDevice d = deviceData.Device;
                d.Ref = _nextRef++;
                _devices[d.Ref] = d;
                foreach (HsFeature f in deviceData.Features)
                    CreateFeatureForDevice(new NewFeatureData { Feature = f }, d.Ref);
                return d.Ref;
            }
        }

        public int CreateFeatureForDevice(NewFeatureData featureData) => CreateFeatureForDevice(featureData, featureData.Feature.AssociatedDevice);

        private int CreateFeatureForDevice(NewFeatureData featureData, int devRef)
        {
            lock (_lock)
            {
                HsDevice d = GetDeviceByRef(devRef) ?? throw new KeyNotFoundException("no device " + devRef);
                HsFeature f = featureData.Feature;
                f.Ref = _nextRef++;
                f.AssociatedDevice = devRef;
                _devices[f.Ref] = f;
                d.Features.Add(f);
                return f.Ref;
            }
        }

        public bool DeleteDevice(int devRef)
        {
            lock (_lock)
            {
                HsDevice d = GetDeviceByRef(devRef);
                if (d == null) return false;
                foreach (HsFeature f in d.Features) _devices.Remove(f.Ref);
                return _devices.Remove(devRef);
            }
        }

        public bool DeleteFeature(int featRef)
        {
            lock (_lock)
            {
                HsFeature f = GetFeatureByRef(featRef);
                if (f == null) return false;
                GetDeviceByRef(f.AssociatedDevice)?.Features.Remove(f);
                return _devices.Remove(featRef);
            }
        }

        public bool UpdateFeatureValueByRef(int featRef, double value)
        {
            lock (_lock)
            {
                HsFeature f = GetFeatureByRef(featRef);
                if (f == null) return false;
                f.Value = value;
                return true;
            }
        }

        public bool UpdateFeatureValueStringByRef(int featRef, string value)
        {
            lock (_lock)
            {
                HsFeature f = GetFeatureByRef(featRef);
                if (f == null) return false;
                f.Status = value ?? "";
                return true;
            }
        }

        public void AddStatusControlToFeature(int featRef, StatusControl statusControl)
        {
            lock (_lock) ((HsFeature)Get(featRef)).StatusControls.Add(statusControl);
        }

        public void ClearStatusControlsByRef(int featRef)
        {
            lock (_lock) ((HsFeature)Get(featRef)).StatusControls.Clear();
        }

        public void AddStatusGraphicToFeature(int featRef, StatusGraphic statusGraphic)
        {
            lock (_lock) ((HsFeature)Get(featRef)).StatusGraphics.Add(statusGraphic);
        }

        public void ClearStatusGraphicsByRef(int featRef)
        {
            lock (_lock) ((HsFeature)Get(featRef)).StatusGraphics.Clear();
        }
    }
}
