/*
 * Runs the plugin host: it binds the singleton data stores to the HomeSeer controller, builds the
 * settings page, and sends each POST to a feature page looked up by file name. Whether the Z-Wave
 * service is present controls the rest. CheckPluginStatus runs at start-up and before each status
 * report. When the service is absent it marks the plugin critical and unregisters the feature
 * pages; when present it registers them, pushes the stored legacy settings back and reports OK.
 * Device configuration calls go to one DeviceConfigPage, and the IAddDeviceHost members pass
 * straight through to the controller.
 */
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HSPI_ZWaveGui.Features;
using HSPI_ZWaveGui.Model;
using HSPI_ZWaveGui.Model.Data;
using HSPI_ZWaveGui.Model.ZWave;
using HSPI_ZWaveGui.Util;
using QuareVio;
using System;
using System.Collections.Generic;

namespace HSPI_ZWaveGui
{
    public class HSPI : AbstractPlugin, IAddDeviceHost
    {
        public override string Id => "z-wave-gui";

        public override string Name => "Z-Wave UI";

        public override bool SupportsConfigDeviceAll => true;

        /// <summary>
        /// Keyed by each feature's FileName, which is the page name PostBackProc receives; rebuilt
        /// by RegisterFeaturePages.
        /// </summary>
        private Dictionary<string, AbstractFeaturePage> FeaturePages { get; set; } = new Dictionary<string, AbstractFeaturePage>();

        /// <summary>
        /// Guards RegisterFeaturePages so the map is built once while the Z-Wave service stays
        /// available; cleared when the service is found missing.
        /// </summary>
        private bool featurePagesRegistered;

        private DeviceConfigPage DeviceConfigPage;

        /// <summary>
        /// These accessors fetch the singleton on every access, so this class keeps no instance of
        /// the stores itself.
        /// </summary>
        private ZWaveDataService ZWaveService => ZWaveDataService.GetInstance();

        private ConfigDataStore ConfigDataService => ConfigDataStore.GetInstance();

        private SettingsDataStore SettingsDataService => SettingsDataStore.GetInstance();

        public override bool HasSettings => false;

        protected override void Initialize()
        {
            // Binds the singleton stores to the controller first, since the settings pages and the
            // status check below read through them.
            ZWaveDataService.UseDirectServices(HomeSeerSystem, false);
            ConfigDataStore.SetController(HomeSeerSystem);

            DeviceConfigPage = new DeviceConfigPage(HomeSeerSystem);

            // Register setting pages.
            RefreshSettingsPages();

            // Check and report overall  plugin status.
            CheckPluginStatus();
        }

        protected override void OnSettingsLoad()
        {
            // If we have unsaved changes, just skip the load
            if (SettingsDataService.IsCacheValid)
                return;

            // Refresh settings with data from the device
            RefreshSettingsPages();
        }

        protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
        {
            // Both caches are dropped on every change, so the next OnSettingsLoad rebuilds the
            // pages instead of returning early on a valid cache.
            ConfigDataService.InvalidateCache();
            SettingsDataService.InvalidateCache();

            if (changedView.Id == "zwg-target-interface-index")
            {
                // A view of an unexpected type is rejected by returning false.
                if (!(changedView is SelectListView tivSelectListView))
                    return false;

                // To persist the user choices, we commit the changes by ourselves and
                // we don't let the framework handle this.
                ZWaveInterfaceDataStore.GetInstance().SetTargetInterfaceByIndex(tivSelectListView.Selection);

                // Tell the framework not to save anything for us.
                return true;
            }

            if (changedView.Id == "zwg-show-legacy-menu")
            {
                if (!(changedView is ToggleView tivToggleView))
                    return false;

                // Result blocks until the service replies; an empty or whitespace string means
                // success, any other text becomes the exception message for the failed change.
                var error = ZWaveService.SetShowLegacyMenu(tivToggleView.IsEnabled).Result;
                if (string.IsNullOrWhiteSpace(error))
                    return true;

                throw new Exception(error);
            }

            if (changedView.Id == "zwg-show-legacy-device-config-page")
            {
                if (!(changedView is ToggleView tivToggleView))
                    return false;

                // Same contract as the legacy menu toggle: a blank reply means saved, any text
                // means failure.
                var error = ZWaveService.SetShowLegacyDeviceConfigPage(tivToggleView.IsEnabled).Result;
                if (string.IsNullOrWhiteSpace(error))
                    return true;

                throw new Exception(error);
            }

            // Changes to any other view id are accepted as they are.
            return true;
        }

        protected override void BeforeReturnStatus()
        {
            // Checking again here keeps the reported status current if the Z-Wave service stops or
            // restarts after start-up.
            CheckPluginStatus();
        }

        public override string PostBackProc(string page, string data, string user, int userRights)
        {
            // Recreates the map if it was set to null, so the lookup below cannot fail on a null
            // map.
            if (FeaturePages == null)
            {
                FeaturePages = new Dictionary<string, AbstractFeaturePage>();
            }

            if (!FeaturePages.ContainsKey(page))
            {
                // An unknown page gets a JSON error body naming the page and this plugin instead
                // of an exception.
                return JsonError.CreateJson("Page " + page + " does not exist in plugin " + Name);
            }

            try
            {
                return FeaturePages[page].PostBackProc(data, user, userRights);
            }
            catch (Exception ex)
            {
                // Any failure inside a feature page is logged and returned to the caller as a JSON
                // error carrying the exception message.
                QuareVio.Logging.Log(ex, "");
                return JsonError.CreateJson("Error during POST to " + page + " - " + ex.Message);
            }
        }

        public override string GetJuiDeviceConfigPage(int deviceRef)
        {
            // All device configuration work is handed to the DeviceConfigPage created in
            // Initialize.
            return DeviceConfigPage.GetJuiDeviceConfigPage(deviceRef);
        }

        protected override bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
        {
            return DeviceConfigPage.OnDeviceConfigChange(deviceConfigPage, deviceRef);
        }

        public override bool HasJuiDeviceConfigPage(int deviceRef)
        {
            return DeviceConfigPage.HasJuiDeviceConfigPage(deviceRef);
        }

        /// <summary>
        /// Steps run in a fixed order. Registration and the setting refresh happen only after
        /// validation succeeds, and Status is set to OK last, so an exception in the refresh steps
        /// leaves the previous status in place.
        /// </summary>
        private void CheckPluginStatus()
        {
            // The ZWave plugin must be loaded before doing anything.
            // Let's check for it first.
            if (!ZWaveService.ValidateZWaveServicePluginAsync().Result)
            {
                Status = PluginStatus.Critical("This application requires the Z-Wave plugin version 3.0.6.0 or later, or the Z-Wave plugin is not running.");
                UnRegisterFeaturePages();
                return;
            }

            // Re-register feature pages in case the plugin went down.
            RegisterFeaturePages();

            // Refresh GUI settings from gui and core plugin, also updates caches.
            // The main reason we fetch these from the Core Plugin here is because
            // if the core plugin is reset, our settings will be wiped and
            // the user has no way of fixing this other than going to our plugin page
            // and re-saving those settings.
            RefreshShowLegacyMenuSetting();
            RefreshShowLegacyDeviceConfigPageSetting();

            // Everything checks out, report we're fine.
            Status = PluginStatus.Ok();
        }

        /// <summary>
        /// Runs the full status check, with its effects on Status and page registration, before
        /// comparing.
        /// </summary>
        internal bool IsCorePluginConnected()
        {
            CheckPluginStatus();
            return Status == PluginStatus.Ok();
        }

        private void RegisterFeaturePages()
        {
            // Replaces the whole map unless the pages are already registered. Add throws
            // ArgumentException if two features share a FileName.
            if (featurePagesRegistered) return;

            // A new map replaces the old one, dropping any entries left over after
            // UnRegisterFeaturePages.
            FeaturePages = new Dictionary<string, AbstractFeaturePage>();

            // Of the seven features, only the add-device one gets the plugin as host, which gives
            // it the IAddDeviceHost members below.
            var addDeviceFeature = new AddDeviceFeature
            {
                PluginHost = this
            };
            var removeDeviceFeature = new RemoveDeviceFeature();
            var addInterfaceFeature = new AddInterfaceFeature();
            var manageInterfaceFeature = new ManageInterfacesFeature();
            var deviceDiagfFeature = new DeviceDiagfFeature();
            var updateDeviceFirm = new UpdateDeviceFirmwareFeature();
            var advancedControllerFunctionsFeature = new AdvancedControllerFunctionsFeatures();

            FeaturePages.Add(addDeviceFeature.FileName, addDeviceFeature);
            FeaturePages.Add(removeDeviceFeature.FileName, removeDeviceFeature);
            FeaturePages.Add(addInterfaceFeature.FileName, addInterfaceFeature);
            FeaturePages.Add(manageInterfaceFeature.FileName, manageInterfaceFeature);
            FeaturePages.Add(deviceDiagfFeature.FileName, deviceDiagfFeature);
            FeaturePages.Add(updateDeviceFirm.FileName, updateDeviceFirm);
            FeaturePages.Add(advancedControllerFunctionsFeature.FileName, advancedControllerFunctionsFeature);
            // Set only after every Add succeeds, so a duplicate FileName leaves the flag false and
            // the next status check builds the map again.
            featurePagesRegistered = true;
        }

        private void UnRegisterFeaturePages()
        {
            // Cleared before the early return, so even an empty map is rebuilt at the next
            // successful check.
            featurePagesRegistered = false;
            if (FeaturePages.Count == 0) return;

            foreach (var feature in FeaturePages)
            {
                // Each page is unregistered under this plugin's Id, using the same FileName key it
                // is stored under.
                HomeSeerSystem.UnregisterFeaturePage(Id, feature.Key);
            }
        }

        /// <summary>
        /// Removing pages first keeps repeated loads from adding the same settings page again.
        /// </summary>
        private void RefreshSettingsPages()
        {
            // Clear all existing settings pages
            Settings.RemoveAll();

            // Add page 1
            Settings.Add(SettingsDataService.GetBasicSettingsPage());
        }

        private void RefreshShowLegacyMenuSetting()
        {
            ZWaveService.SetShowLegacyMenu(ConfigDataStore.GetInstance().GetShowLegacyMenu());
        }

        private void RefreshShowLegacyDeviceConfigPageSetting()
        {
            ZWaveService.SetShowLegacyDeviceConfigPage(ConfigDataStore.GetInstance().GetShowLegacyDeviceConfigPage());
        }

        #region IAddDeviceHost Members

        /// <inheritdoc />
        public string GetNameByRef(int devOrFeatRef)
        {
            return HomeSeerSystem.GetNameByRef(devOrFeatRef);
        }

        /// <summary>
        /// Thin pass-throughs to the controller, so the add-device feature can read and update
        /// devices through this host.
        /// </summary>
        public HsDevice GetDeviceWithFeaturesByRef(int devRef)
        {
            return HomeSeerSystem.GetDeviceWithFeaturesByRef(devRef);
        }

        public HsDevice UpdateDeviceByRef(int devRef, Dictionary<EProperty, object> changes)
        {
            return HomeSeerSystem.UpdateDeviceByRef(devRef, changes);
        }

        public void UpdateFeatureByRef(int featRef, Dictionary<EProperty, object> changes)
        {
            HomeSeerSystem.UpdateFeatureByRef(featRef, changes);
        }

        #endregion

        #region Implementation - using Z-Wave legacy plugin function

        /// <summary>
        /// Reads the device list from the z-wave server
        /// </summary>
        /// <returns></returns>
        public object GetDeviceList()
        {
            // Calls the legacy Z-Wave plugin's GetDeviceList with an empty instance and no
            // arguments, and returns the raw object result without casting it.
            return HomeSeerSystem.LegacyPluginFunction("Z-Wave", "", "GetDeviceList", new object[] { });
        }

        public List<ZwaveInterface> GetInterfacesList()
        {
            return ZWaveInterfaceDataStore.GetInstance().GetInterfaces(true);
        }

        #endregion
    }
}
