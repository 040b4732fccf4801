/*
 * HomeSeer plug-in entry class: HomeSeer calls these overrides, and each one hands off to the
 * shared Controller singleton, which keeps all state. The settings file name comes from
 * Controller.IniFile. Initialize gives the controller the HomeSeer system before calling Init,
 * because Init reads its settings through it.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Logging;
using HomeSeer.Jui.Views;

namespace HSPI_HSMyQ
{
    public class HSPI : AbstractPlugin
    {
        // These properties are part of the AbstractPlugin class and are mandatory to be set for the plugin to load properly
        public override string Id { get; } = "HSMyQ";
        public override string Name { get; } = "HS MyQ";
        /// <summary>
        /// Follows Controller.IniFile, which changes when Controller.Instance is set.
        /// </summary>
        protected override string SettingsFileName { get { return this.Controller.IniFile; } }

        private Controller Controller { get; set; }

        public override bool HasSettings
        {
            get
            {
                return true;
            }
        }
        public override bool SupportsConfigDevice
        {
          get
          {
            return false;
          }
        }

        public HSPI() : base()
        {
            this.Controller = Controller.GetInstance();
        }

        #region "Mandatory Base implementations"

        protected override void Initialize()
        {
            this.Controller.HS = this.HomeSeerSystem;
            // The error string that Init returns on failure is not checked here, so errors reach
            // only the log.
            this.Controller.Init();
        }

        protected override void OnShutdown()
        {
            this.Controller.Shutdown();
        }

        protected override void OnSettingsLoad()
        {
            this.Settings = this.Controller.GetJuiSettingsPages();
        }

        protected override void OnSettingPageSave(Page pageDelta)
        {
          this.Controller.SaveJuiSettingsPage(pageDelta);
        }

        /// <summary>
        /// Accepts every single-setting change; values are applied when the whole page is saved in
        /// OnSettingPageSave.
        /// </summary>
        protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
        {
            return true;
        }

        public override string GetJuiDeviceConfigPage(int deviceRef)
        {
          return this.Controller.GetJuiDeviceConfigPage(deviceRef);
        }

        protected override bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
        {
          return this.Controller.OnJuiConfigPageChange(deviceConfigPage, deviceRef);
        }
        /// <summary>
        /// Refreshes the status from the controller before HomeSeer reads it, so it shows whether
        /// credentials have been entered.
        /// </summary>
        protected override void BeforeReturnStatus()
        {
          Status = this.Controller.GetPluginstatus();
        }

        // Optional standard plug-in methods
        public override void SetIOMulti(List<ControlEvent> controlEvents)
        {
          // Handles each event separately. The controller logs and swallows its own errors, so one
          // failing event does not stop the others.
          foreach (var cc in controlEvents)
          {
                this.Controller.ControlDevice(cc);
          }
        }

        public override string PostBackProc(string page, string data, string user, int userRights)
        {
          return this.Controller.PostBackProc(page, data, user, userRights);
        }

        public string GetHtmlFragment(string page, string name)
        {
          return this.Controller.GetHtmlFragment(page, name);
        }



    }
        #endregion
}
