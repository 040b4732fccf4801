/*
 * Adapts the HomeSeer SDK's AbstractPlugin callbacks to the singleton Controller, forwarding
 * lifecycle, settings, status, device control and page requests to it. HomeSeerSystem is passed to
 * the controller just before Init. GetHubs returns a serializable copy of the current hubs.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Views;
using System.Web;
using HomeSeer.PluginSdk.Devices;

namespace HSPI_HarmonyHub
{
    public class HSPI : AbstractPlugin
    {
        /// <summary>
        /// The settings file follows the controller's IniFile, which depends on the Instance name.
        /// </summary>
        protected override string SettingsFileName => Controller.IniFile;

        private Controller Controller { get; set; }

        public override bool HasSettings => true;

        public override string Id { get; } = "HarmonyHub";

        public override string Name { get; } = "Harmony Hub";

        public HSPI()
        {
            // The constructor only fetches the singleton. The HomeSeer handle is attached later,
            // in Initialize.
            Controller = Controller.GetInstance();
        }

        protected override void Initialize()
        {
            // This must come before Init, because Init reads the ini file and registers pages
            // through HS.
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

        protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
        {
            // Every setting change is accepted without checks.
            return true;
        }

        protected override void BeforeReturnStatus()
        {
            Status = Controller.GetPluginstatus();
        }

        public override void SetIOMulti(List<ControlEvent> controlEvents)
        {
            // Each control event is routed on its own, so an empty list does nothing.
            foreach(ControlEvent cc in controlEvents)
            {
                Controller.SetControlValue(cc);
            }
        }

        public List<HubControllerSerializable> GetHubs()
        {
            // The list is built under the Hubs lock and copied with ToList. Callers can then
            // enumerate it without holding the lock while the background task or AddHubPage adds
            // hubs.
            lock (Controller.Hubs)
                return Controller.Hubs.Select(d => HubControllerSerializable.FromHubController(d.Value)).ToList();
        }

        public override string PostBackProc(string page, string data, string user, int userRights)
        {
            return Controller.PostBackProc(page, data, user, userRights);
        }

        public string GetHtmlFragment(string page, string name)
        {
            return Controller.GetHtmlFragment(page, name);
        }
    }
}
