/*
 * Connects the HomeSeer plugin SDK to the shared Controller singleton, passing each callback
 * (initialisation, shutdown, settings pages, device config page, status and control events) on to
 * it. Initialize gives the controller the HomeSeer system object before calling Init, so the
 * controller's HS is set before its start-up work runs.
 */
using HomeSeer.Jui;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Logging;
using HomeSeer.PluginSdk.Types;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using TuyaApi;
using Newtonsoft.Json;

namespace HSPI_Tuya
{
    public class HSPI : AbstractPlugin
    {
        public override string Name { get; } = "Tuya";
        public override string Id { get; } = "Tuya";

        /// <summary>
        /// The settings file name is supplied by the controller.
        /// </summary>
        protected override string SettingsFileName => Controller.IniFile;
        private Controller Controller { get; set; }

        public override bool HasSettings => true;
        public override bool SupportsConfigDevice => true;

        public HSPI()
        {
            // Takes the same singleton that DeviceMapping instances use, so both share the
            // controller state.
            this.Controller = HSPI_Tuya.Controller.GetInstance();
        }

        protected override void Initialize()
        {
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
        /// Accepts every change; saving is handled by OnSettingPageSave.
        /// </summary>
        protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
        {
            return true;
        }

        public override string GetJuiDeviceConfigPage(int deviceRef)
        {
            return Controller.GetJuiDeviceConfigPage(deviceRef);
        }

        protected override void BeforeReturnStatus()
        {
            // The plugin status is refreshed from the controller each time HomeSeer asks for it.
            Status = Controller.GetPluginstatus();
        }

        /// <summary>
        /// Events are passed to the controller one at a time, in the order HomeSeer supplied them.
        /// </summary>
        public override void SetIOMulti(List<ControlEvent> controlEvents)
        {
            foreach (var cc in controlEvents)
            {
                Controller.SetControlValue(cc);
            }
        }

        public override string PostBackProc(string page, string data, string user, int userRights)
        {
            return Controller.PostBackProc(page, data, user, userRights);
        }

        public List<SerializableDevice> GetDevices()
        {
            // ReSharper disable once ConvertClosureToMethodGroup
            return Controller.Devices.OrderBy(d => d.Name).Select(d => SerializableDevice.FromDevice(d)).ToList();
        }

        public string GetHtmlFragment(string page, string name)
        {
            return Controller.GetHtmlFragment(page, name);
        }
    }
}
