using System.Collections.Generic;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.Jui.Views;
using System.Linq;

namespace HSPI_LIFX
{
    /// <summary>
    /// This is the main entry point from HomeSeer.  This class forwards many calls down to the controller singleton
    /// </summary>
    public class HSPI : AbstractPlugin
    {
        /// <summary>
        /// The settings file name follows the Controller instance name, for example
        /// "LIFX_MainFloor.ini".
        /// </summary>
        protected override string SettingsFileName => Controller.IniFile;
        /// <summary>
        /// Controller is singleton instance
        /// </summary>
        private Controller Controller { get; set; }
        public override bool HasSettings => true;
        public override bool SupportsConfigDevice => true;

        // Set the plugin's unique ID and name here.
        public override string Id { get; } = Controller.PLUGIN_ID;
        public override string Name { get; } = Controller.PLUGIN_NAME;

        public HSPI() : base()
        {
            // Every part of the plugin shares this singleton, so its state outlives a single
            // plugin init.
            Controller = Controller.GetInstance();
        }

        /// <summary>
        /// Main plugin startup
        /// </summary>
        protected override void Initialize()
        {
            // HS must be set before Init, because Init registers feature pages and reads the IP
            // address through it.
            Controller.HS = HomeSeerSystem;
            Controller.Init();
        }

        protected override void OnShutdown()
        {
            Controller.Shutdown();
        }

        protected override void OnSettingsLoad()
        {
            Settings = Controller.GetJuiSettingsPages();
        }

        protected override void OnSettingPageSave(Page pageDelta)
        {
            Controller.SaveJuiSettingsPage(pageDelta);
        }

        /// <summary>
        /// Every individual change is accepted; validation and applying happen in
        /// OnSettingPageSave.
        /// </summary>
        protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
        {
            return true;
        }
        public override string GetJuiDeviceConfigPage(int deviceRef)
        {
            return Controller.GetJuiDeviceConfigPage(deviceRef);
        }
        protected override bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
        {
            return Controller.OnJuiConfigPageChange(deviceConfigPage, deviceRef);
        }

        // Override the BeforeReturnStatus method so you can return an updated Status to the system
        protected override void BeforeReturnStatus()
        {
            Status = Controller.GetPluginstatus();
        }

        /// <summary>
        /// This is called when HomeSeer passes control events down to the plugin.
        /// </summary>
        /// <param name="controlEvents"></param>
        public override void SetIOMulti(List<ControlEvent> controlEvents)
        {
            Controller.ControlDevices(controlEvents);
        }

        // These are some custom methods used by our custom feature pages

        public List<DeviceMappingSerializable> GetDevices()
        {
            // Returns detached copies, so callers cannot change the live mappings.
            return Controller.DeviceMappings.Select(d => DeviceMappingSerializable.FromDeviceMapping(d.Value)).ToList();
        }

        /// <summary>
        /// Handles postbacks from our custom feature pages
        /// </summary>
        /// <param name="page"></param>
        /// <param name="data"></param>
        /// <param name="user"></param>
        /// <param name="userRights"></param>
        /// <returns></returns>
        public override string PostBackProc(string page, string data, string user, int userRights)
        {
            return Controller.PostBackProc(page, data, user, userRights);
        }

        /// <summary>
        /// Retrieves HTML fragments from our custom feature pages
        /// </summary>
        /// <param name="page"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public string GetHtmlFragment(string page, string name)
        {
            return Controller.GetHtmlFragment(page, name);
        }
    }
}
