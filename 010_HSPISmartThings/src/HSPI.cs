/*
 * Connects the SmartThings integration to the HomeSeer plugin host by handing each host callback
 * to the shared Controller singleton. The constructor fetches that singleton. Initialize gives it
 * the host's HomeSeerSystem before calling Init. The settings, device-config, status and control
 * callbacks then delegate to it.
 */
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_SmartThings {
    public class HSPI : AbstractPlugin {
        /// <summary>
        /// The settings file name comes from the controller, so the host and the controller work on
        /// the same ini file.
        /// </summary>
        protected override string SettingsFileName { get => Controller.IniFile; }

        Controller Controller { get; set; }

        public override bool HasSettings { get => true; }

        public override bool SupportsConfigDevice { get => true; }

        public override string Id { get;} = "SmartThings";

        public override string Name { get; } = "SmartThings";

        public HSPI() {
            Controller = Controller.GetInstance();
        }

        protected override void Initialize() {
            // HS is assigned before Init so the controller already holds the host reference when
            // it starts; HSTarget also reads this property when it is built.
            Controller.HS = HomeSeerSystem;
            Controller.Init();
        }

        protected override void OnShutdown() {
            Controller.Shutdown();
        }

        protected override void OnSettingsLoad() {
            Settings = Controller.GetJuiSettingsPages();
        }

        protected override void OnSettingPageSave(Page pageDelta) {
            Controller.SaveJuiSettingsPage(pageDelta);
        }

        /// <summary>
        /// Every change is accepted here without being acted on; values are applied only when the
        /// page is saved through OnSettingPageSave.
        /// </summary>
        protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView) {
            return true;
        }

        public override string GetJuiDeviceConfigPage(int deviceRef) {
            return Controller.GetJuiDeviceConfigPage(deviceRef);
        }

        protected override bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef) {
            return Controller.OnDeviceConfigChange(deviceConfigPage, deviceRef);
        }

        protected override void BeforeReturnStatus() {
            Status = Controller.GetPluginstatus();
        }

        public override void SetIOMulti(List<ControlEvent> controlEvents) {
            // Events go to the controller one at a time, in the order the host supplied them.
            foreach (var d in controlEvents)
                Controller.SetControlValue(d);
        }

        public override string PostBackProc(string page, string data, string user, int userRights) {
            return Controller.PostBackProc(page, data, user, userRights);
        }

        public List<SerializableScene> GetScenes() {
            // Scenes are sorted by name before conversion, so callers get an alphabetical list of
            // serializable copies; GetDevices does the same by label.
            return Controller.Scenes.OrderBy(s => s.SceneName).Select(s => SerializableScene.FromSceneSummary(s)).ToList();
        }

        public List<SerializableDevice> GetDevices() {
            return Controller.Devices.OrderBy(d => d.Label).Select(d => SerializableDevice.FromDevice(d)).ToList();
        }

        public string GetHtmlFragment(string page, string name) {
            return Controller.GetHtmlFragment(page, name);
        }
    }
}
