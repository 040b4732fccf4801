/*
 * Singleton that holds the four data API interfaces the plugin talks through and routes the
 * legacy-page settings. UseDirectServices must run before the other calls; it points all four at
 * direct implementations, with one ZWaveDirectService object filling three roles. The setters
 * first ask the config API to show or hide pages. They persist the choice in ConfigDataStore only
 * when that call reports success with an empty string.
 */
using System;
using System.Threading.Tasks;
using QuareVio;
using HomeSeer.PluginSdk;
using HSPI_ZWaveGui.Model.Data.Api;
using HSPI_ZWaveGui.Model.Data.Direct;

namespace HSPI_ZWaveGui.Model.Data
{
	public class ZWaveDataService
	{
		private static ZWaveDataService _singleInstance;

        public IZWaveDataApi ZWaveService;
        public IHsJsonDataApi HsService;
		public IZWaveConfigApi ZWaveConfigService;
		public IZWaveDeviceConfigApi ZWaveDeviceConfigService;

		public static ZWaveDataService GetInstance()
        {
	        if(_singleInstance != null)
	        {
		        return _singleInstance;
            }

	        _singleInstance = new ZWaveDataService();
	        return _singleInstance;
        }

        public static void UseDirectServices(IHsController controller, bool overwriteService = false)
        {
	        if(_singleInstance == null)
	        {
		        _singleInstance = new ZWaveDataService();
	        }

	        // Only ZWaveService and HsService are checked; if either is set, rewiring needs
	        // overwriteService set to true, or the call throws.
	        if(_singleInstance.ZWaveService != null ||
				_singleInstance.HsService != null)
	        {
		        if(!overwriteService)
		        {
			        throw new Exception("Services are already configured and overwriteService is not set. Are you sure you mean to do this here?");
		        }
	        }

	        var directService = new ZWaveDirectService(controller);
	        _singleInstance.ZWaveService = directService;
	        _singleInstance.HsService = new HsDirectService(controller);
	        _singleInstance.ZWaveConfigService = directService;
	        _singleInstance.ZWaveDeviceConfigService = directService;
        }

		public async Task<bool> ValidateZWaveServicePluginAsync()
		{
            try
            {
                // Any exception is logged and yields false, including the one from an unset
                // HsService when UseDirectServices has not run.
                var versionString = await HsService.GetZWavePluginVersionAsync();

                Logging.Log(this, "Z-Wave version number returned : " + versionString + " - need 3.0.6.0 - checking...");

                return VersionsUtil.IsCompatibleWithVersion(versionString, "3.0.6.0", 4);
            }
            catch(Exception ex)
            {
                Logging.Log(ex, "");
            }

            return false;
        }

		/// <summary>
		/// Delegates to ConfigDataStore, so the value may be up to 15 minutes old unless that
		/// store's cache is invalidated.
		/// </summary>
		public bool GetShowLegacyMenu()
		{
			return ConfigDataStore.GetInstance().GetShowLegacyMenu();
		}

        /// <summary>
        /// Returns an empty string on success and error text otherwise; exceptions are turned into
        /// text here, so callers read failures from the string rather than catching them.
        /// </summary>
        public async Task<string> SetShowLegacyMenu(bool showLegacyMenu)
		{
			try
			{
				string result = "";
				if(showLegacyMenu)
				{
					result = await ZWaveConfigService.ShowFeaturePages();
                }
				else
				{
					result = await ZWaveConfigService.HideFeaturePages();
                }

				// A blank result means the config API succeeded, and only then is the flag stored;
				// on failure ConfigDataStore keeps the previous value.
				if(string.IsNullOrWhiteSpace(result))
				{
					ConfigDataStore.GetInstance().SetShowLegacyMenu(showLegacyMenu);
					return result;
				}
				else
				{
					Logging.Log(this, "Error while setting ShowLegacyMenu - " + result);
					return result;
				}
            }
            catch(Exception ex)
            {
				Logging.Log(ex, "");
                return "Error while setting ShowLegacyMenu - " + ex.Message;
            }
		}

		public bool GetShowLegacyDeviceConfigPage()
		{
			return ConfigDataStore.GetInstance().GetShowLegacyDeviceConfigPage();
		}

        /// <summary>
        /// Mirrors SetShowLegacyMenu for the device config page: an empty string on success, and
        /// the stored flag unchanged on failure.
        /// </summary>
        public async Task<string> SetShowLegacyDeviceConfigPage(bool showLegacyDeviceConfigPage)
		{
            try
			{
				string result = "";
				if(showLegacyDeviceConfigPage)
				{
					result = await ZWaveConfigService.ShowDeviceConfigPage();
                }
				else
				{
					result = await ZWaveConfigService.HideDeviceConfigPage();
                }

				if(string.IsNullOrWhiteSpace(result))
				{
					ConfigDataStore.GetInstance().SetShowLegacyDeviceConfigPage(showLegacyDeviceConfigPage);
                    return result;
                }
				else
				{
					Logging.Log(this,"Error while setting ShowLegacyDeviceConfigPage - " + result);
					return result;
                }
            }
            catch(Exception ex)
            {
                Logging.Log(ex, "");
                return "Error while setting ShowLegacyDeviceConfigPage - " + ex.Message;
            }
        }
	}
}
