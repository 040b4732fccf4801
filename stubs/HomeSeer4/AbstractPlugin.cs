// Stand-in for the HS4 SDK's plug-in base class, status and host interface (HomeSeer.PluginSdk).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Logging;

namespace HomeSeer.PluginSdk
{
    public enum EPluginStatus { Ok, Info, Warning, Critical }

    public partial class PluginStatus
    {
        public EPluginStatus Status { get; private set; }
        public string StatusText { get; private set; } = "";

        public static PluginStatus Ok() => new PluginStatus { Status = EPluginStatus.Ok };
        public static PluginStatus Info(string message) => new PluginStatus { Status = EPluginStatus.Info, StatusText = message };
        public static PluginStatus Critical(string message) => new PluginStatus { Status = EPluginStatus.Critical, StatusText = message };
    }

    public static partial class Constants
    {
        public enum HSEvent { CONFIG_CHANGE }
    }

    /// <summary>What HomeSeer offers a plug-in.</summary>
    public partial interface IHsController
    {
        string GetINISetting(string section, string key, string defaultVal, string fileName = "");
        void SaveINISetting(string section, string key, string value, string fileName);
        Dictionary<string, string> GetIniSection(string section, string fileName);
        void WriteLog(ELogType logType, string message, string pluginName, string color = "");
        void RegisterFeaturePage(string pluginId, string pageFilename, string linkText);
        void UnregisterFeaturePage(string pluginId, string pageFilename);
        string GetAppPath();
        string GetIpAddress();
        List<int> GetRefsByInterface(string interfaceName, bool deviceOnly = false);
        bool IsRefDevice(int devOrFeatRef);
        HsDevice GetDeviceByRef(int devRef);
        HsFeature GetFeatureByRef(int featRef);
        HsDevice GetDeviceWithFeaturesByRef(int devRef);
        object GetPropertyByRef(int devOrFeatRef, EProperty property);
        int CreateDevice(NewDeviceData deviceData);
        int CreateFeatureForDevice(NewFeatureData featureData);
        bool DeleteDevice(int devRef);
        bool DeleteFeature(int featRef);
        bool UpdateFeatureValueByRef(int featRef, double value);
        bool UpdateFeatureValueStringByRef(int featRef, string value);
        void UpdatePropertyByRef(int devOrFeatRef, EProperty property, object value);
        void AddStatusControlToFeature(int featRef, StatusControl statusControl);
        void ClearStatusControlsByRef(int featRef);
        void AddStatusGraphicToFeature(int featRef, StatusGraphic statusGraphic);
        void ClearStatusGraphicsByRef(int featRef);
    }

    /// <summary>
    /// The base of every HS4 plug-in. Connect makes the stand-in host (HsHost) this plug-in's
    /// HomeSeer, in the same process.
    /// </summary>
    public abstract partial class AbstractPlugin
    {
        public abstract string Id { get; }
        public abstract string Name { get; }
        public virtual bool HasSettings => false;
        public virtual bool SupportsConfigDevice => false;
        public virtual bool SupportsConfigDeviceAll => false;
        protected virtual string SettingsFileName => Id + ".ini";

        public IHsController HomeSeerSystem { get; private set; }
        public SettingsCollection Settings { get; protected set; } = new SettingsCollection();
        public PluginStatus Status { get; protected set; } = PluginStatus.Ok();

        protected abstract void Initialize();
        protected virtual void OnShutdown() { }
        protected virtual void OnSettingsLoad() { }
        protected virtual void OnSettingPageSave(Page pageDelta) { }
        protected virtual bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView) => true;
        protected virtual bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef) => true;
        protected virtual void BeforeReturnStatus() { }

        public virtual void SetIOMulti(List<ControlEvent> controlEvents) { }
        public virtual string PostBackProc(string page, string data, string user, int userRights) => "";
        public virtual bool HasJuiDeviceConfigPage(int deviceRef) => SupportsConfigDevice;
        public virtual string GetJuiDeviceConfigPage(int deviceRef) => "";

        /// <summary>Runs the plug-in on the stand-in host until "quit" or the end of standard input.</summary>
        public void Connect(string[] args)
        {
            var host = new HsHost(this);
            HomeSeerSystem = host;
            Initialize();
            host.Run(Console.In, Console.Out);
        }

        /// <summary>The plug-in's settings pages, as HomeSeer asks for them.</summary>
        public SettingsCollection GetJuiSettingsPages()
        {
            OnSettingsLoad();
            return Settings;
        }

        /// <summary>Changes one settings view, as a user saving it on the settings page.</summary>
        public bool SaveJuiSettingsView(string viewId, string value)
        {
            foreach (Page page in GetJuiSettingsPages().Where(p => p != null))
            {
                AbstractView current = page.AllViews.FirstOrDefault(v => v.Id == viewId);
                if (current == null) continue;
                AbstractView changed = current.WithStringValue(value);
                if (!OnSettingChange(page.Id, current, changed)) return false;
                var delta = new Page { Id = page.Id, Name = page.Name };
                delta.AddView(changed);
                OnSettingPageSave(delta);
                return true;
            }
            throw new KeyNotFoundException("no settings view " + viewId);
        }

        /// <summary>Hands the changed views of a device config page (JSON) to the plug-in.</summary>
        public bool SaveJuiDeviceConfigPage(string pageContent, int deviceRef) => OnDeviceConfigChange(Page.FromJsonString(pageContent), deviceRef);

        public PluginStatus OnStatusCheck()
        {
            BeforeReturnStatus();
            return Status;
        }

        public void ShutdownIO() => OnShutdown();

        /// <summary>A script call: the plug-in's public method of that name.</summary>
        public object PluginFunction(string procName, object[] parms)
        {
            MethodInfo m = GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .FirstOrDefault(x => x.Name == procName && x.GetParameters().Length == (parms?.Length ?? 0));
            if (m == null) throw new MissingMethodException(GetType().Name, procName);
            object[] converted = m.GetParameters().Select((p, i) => Convert.ChangeType(parms[i], p.ParameterType)).ToArray();
            return m.Invoke(this, converted);
        }
    }
}
