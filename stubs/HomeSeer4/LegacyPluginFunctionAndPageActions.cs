// Stand-in for the HS4 SDK and host: what part 014 (Z-Wave UI) needs beyond the rest of stubs/HomeSeer4, with the host's
// routing of LegacyPluginFunction to a legacy (HS3) plug-in run on the HS3 stand-in host in this process.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using HomeSeer.Jui.Types;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Features;
using Newtonsoft.Json;

namespace HomeSeer.PluginSdk
{
    public partial interface IHsController
    {
        object LegacyPluginFunction(string plugName, string plugInstance, string procName, object[] parms);
        string GetPluginVersionByName(string pluginName);
        string GetNameByRef(int devOrFeatRef);
        HsDevice UpdateDeviceByRef(int devRef, Dictionary<EProperty, object> changes);
        void UpdateFeatureByRef(int featRef, Dictionary<EProperty, object> changes);
    }

    public partial class HsHost
    {
        /// <summary>A legacy plug-in running beside this one: its version, its PluginFunction and its host's devices.</summary>
        private class LegacyPlugin
        {
            public string Version;
            public Func<string, object[], object> Function;
            public Func<int, Dictionary<string, object>> Device;
            public Action<int, string, string> UpdateDevice;
            public Action Shutdown;
        }

        private readonly Dictionary<string, LegacyPlugin> _legacyPlugins = new Dictionary<string, LegacyPlugin>();

        /// <summary>
        /// Starts each legacy (HS3) plug-in named by an argument legacy=PATH (the path of its exe) on the HS3
        /// stand-in host beside it in this process, as HomeSeer runs its legacy plug-ins, and keeps its name,
        /// version, PluginFunction, devices and its host's quit. One that does not start is logged and stays absent.
        /// </summary>
        public void StartLegacyPlugins(string[] args)
        {
            foreach (string arg in args.Where(a => a.StartsWith("legacy=")))
            {
                string exePath = Path.GetFullPath(arg.Substring("legacy=".Length));
                try
                {
                    Assembly hs3 = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(exePath), "HomeSeer3.dll"));
                    Type hostType = hs3.GetType("HomeSeer3.StandIn.StandInHost");
                    var started = (Tuple<string, Func<string, object[], object>, Func<int, Dictionary<string, object>>, Action<int, string, string>>)
                        hostType.GetMethod("StartBeside").Invoke(null, new object[] { exePath, (Action<string, string, string>)RegisterFeaturePage });
                    object host = hostType.GetProperty("Current").GetValue(null);
                    string version = AssemblyName.GetAssemblyName(exePath).Version.ToString();
                    _legacyPlugins[started.Item1] = new LegacyPlugin
                    {
                        Version = version, Function = started.Item2, Device = started.Item3, UpdateDevice = started.Item4,
                        Shutdown = () => hostType.GetMethod("Execute").Invoke(host, new object[] { "quit" }),
                    };
                    WriteLog(Logging.ELogType.Info, $"legacy plug-in {started.Item1} {version} started", "HomeSeer");
                }
                catch (Exception ex)
                {
                    WriteLog(Logging.ELogType.Error, $"legacy plug-in {exePath} did not start: {(ex.InnerException ?? ex).Message}", "HomeSeer");
                }
            }
        }

        /// <summary>Shuts each legacy plug-in down (ShutdownIO) through its host's quit, as HomeSeer shuts down every plug-in it runs.</summary>
        private void ShutdownLegacyPlugins()
        {
            foreach (LegacyPlugin plugin in _legacyPlugins.Values) plugin.Shutdown();
        }

        /// <summary>The legacy plug-in's own PluginFunction; null when no such plug-in runs.</summary>
        public object LegacyPluginFunction(string plugName, string plugInstance, string procName, object[] parms) =>
            _legacyPlugins.TryGetValue(plugName, out var plugin) ? plugin.Function(procName, parms) : null;

        /// <summary>The version of the plug-in's assembly; "" when no such plug-in runs.</summary>
        public string GetPluginVersionByName(string pluginName) =>
            _legacyPlugins.TryGetValue(pluginName, out var plugin) ? plugin.Version : "";

        /// <summary>A device that a legacy plug-in's host keeps, as a device with its features; null when none has it.</summary>
        private HsDevice LegacyDevice(int devRef)
        {
            foreach (LegacyPlugin plugin in _legacyPlugins.Values)
            {
                Dictionary<string, object> d = plugin.Device(devRef);
                if (d == null) continue;
                var device = new HsDevice { Ref = devRef, Name = (string)d["Name"], Location = (string)d["Location"], Location2 = (string)d["Location2"], Interface = (string)d["Interface"] };
                foreach (var named in (Dictionary<string, string>)d["PlugExtraData"]) device.PlugExtraData[named.Key] = named.Value;
                foreach (int featRef in (int[])d["Features"])
                    if (LegacyDevice(featRef) is HsDevice f)
                        device.Features.Add(new HsFeature { Ref = featRef, Name = f.Name, Location = f.Location, Location2 = f.Location2, Interface = f.Interface, PlugExtraData = f.PlugExtraData, AssociatedDevice = devRef });
                return device;
            }
            return null;
        }

        public string GetNameByRef(int devOrFeatRef) => Get(devOrFeatRef).Name;

        public HsDevice UpdateDeviceByRef(int devRef, Dictionary<EProperty, object> changes)
        {
            UpdateFeatureByRef(devRef, changes);
            return GetDeviceByRef(devRef);
        }

        /// <summary>Changes this host's device or feature, or else the legacy plug-in host's device of that ref.</summary>
        public void UpdateFeatureByRef(int featRef, Dictionary<EProperty, object> changes)
        {
            bool own;
            lock (_lock) own = _devices.ContainsKey(featRef);
            LegacyPlugin legacy = own ? null : _legacyPlugins.Values.FirstOrDefault(p => p.Device(featRef) != null);
            foreach (var change in changes)
            {
                if (legacy != null) legacy.UpdateDevice(featRef, change.Key.ToString(), (string)change.Value);
                else UpdatePropertyByRef(featRef, change.Key, change.Value);
            }
        }
    }
}

namespace HomeSeer.PluginSdk.Features
{
    /// <summary>Named string values to build a request from.</summary>
    public partial class GenericJsonData
    {
        internal readonly Dictionary<string, string> Values = new Dictionary<string, string>();

        public void Put(string key, string value) => Values[key] = value;
    }

    public partial class JsonRequest
    {
        private const string RequestKey = "request";

        public JsonRequest() : this((Dictionary<string, string>)null)
        {
        }

        public JsonRequest(GenericJsonData data) : this(new Dictionary<string, string>(data.Values))
        {
        }

        /// <summary>The name of the callback that the request is for.</summary>
        public string Request
        {
            get => Get(RequestKey);
            set => Put(RequestKey, value);
        }

        public bool Contains(string key) => _values.ContainsKey(key);

        public string ToJson() => JsonConvert.SerializeObject(_values);
    }
}

namespace HomeSeer.PluginSdk.Features.Responses
{
    public partial class JsonResponse
    {
        [JsonExtensionData]
        private readonly Dictionary<string, object> _data = new Dictionary<string, object>();

        public JsonResponse(JsonRequest request, string response) : this(request)
        {
            Put("response", response);
        }

        public void Put(string key, string value) => _data[key] = value;
    }
}

namespace HomeSeer.PluginSdk.Features.Responses.PageActions
{
    public partial class FeaturePageAction
    {
        public FeaturePageAction(string action, string selector) : this(action, selector, "")
        {
        }
    }

    /// <summary>The page posts the request back after the delay, in milliseconds.</summary>
    public partial class CallbackPageAction : FeaturePageAction
    {
        public CallbackPageAction(string requestJson, int delay) : base("callback", delay.ToString(), requestJson)
        {
        }
    }

    public partial class ShowPageAction : FeaturePageAction
    {
        public ShowPageAction(string selector) : base("show", selector)
        {
        }
    }

    public partial class SetValuePageAction : FeaturePageAction
    {
        public SetValuePageAction(string selector, string value) : base("set_value", selector, value)
        {
        }
    }

    public partial class SetHtmlPageAction : FeaturePageAction
    {
        public SetHtmlPageAction(string selector, string html) : base("set_html", selector, html)
        {
        }
    }
}

namespace HomeSeer.Jui.Views
{
    public partial class SelectListView
    {
        /// <summary>The key of each option, sent in its place; null when the options are their own keys.</summary>
        public List<string> OptionKeys { get; set; }

        public SelectListView(string id, string name, List<string> options, List<string> optionKeys, ESelectListType style, int selection) : this(id, name, options, style)
        {
            OptionKeys = optionKeys;
            Selection = selection;
        }

        public string GetSelectedOptionKey() => (OptionKeys ?? Options)[Selection];
    }

    public partial class ViewGroup
    {
        public int ViewCount => Views.Count;
    }

    public partial class Page
    {
        public bool ContainsViewWithId(string id) => AllViews.Any(v => v.Id == id);

        public AbstractView GetViewById(string id) =>
            AllViews.FirstOrDefault(v => v.Id == id) ?? throw new KeyNotFoundException("no view " + id);

        /// <summary>Takes the value of a changed view into the view of the same id.</summary>
        public void UpdateViewById(AbstractView view)
        {
            switch (GetViewById(view.Id))
            {
                case SelectListView selectList: selectList.Selection = ((SelectListView)view).Selection; break;
                case InputView input: input.Value = ((InputView)view).Value; break;
                case ToggleView toggle: toggle.IsEnabled = ((ToggleView)view).IsEnabled; break;
                case LabelView label: label.Value = ((LabelView)view).Value; break;
            }
        }
    }

    public partial class PageFactory
    {
        public PageFactory WithLabel(string id, string name) => WithView(new LabelView(id, name));
    }

    public partial class SettingsCollection
    {
        public void RemoveAll() => _pages.Clear();
    }
}
