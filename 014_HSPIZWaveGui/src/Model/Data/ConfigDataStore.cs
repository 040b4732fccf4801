/*
 * Keeps three plugin settings (the target interface unique and two legacy-page flags) in memory
 * and in the "Settings" section of z-wave-gui.ini. It reaches the INI through the static HomeSeer
 * controller, which SetController must supply before any read or write. All three getters share
 * one 15-minute timestamp, so one INI load refreshes every value at once. Setters write the field
 * first and then the INI, and they log a failed save rather than rethrowing it. InvalidateCache
 * forces the next getter to reload.
 */
using System;
using System.Collections.Generic;
using QuareVio;

namespace HSPI_ZWaveGui.Model.Data
{
	public class ConfigDataStore
	{
		public static ConfigDataStore GetInstance()
		{
			if(_singleInstance == null)
			{
				_singleInstance = new ConfigDataStore();
			}

			return _singleInstance;
		}
		private static ConfigDataStore _singleInstance;

		private const double CacheTimeoutMinutes = 15.0;
		/// <summary>
		/// Starting 15 minutes in the past makes the elapsed time at least equal to the timeout,
		/// which fails the &lt; check, so the first getter call always loads from the INI.
		/// </summary>
		private DateTime _lastConfigRequest = DateTime.Now.Subtract(TimeSpan.FromMinutes(CacheTimeoutMinutes));
		private string _targetInterfaceUnique = "";
		private static HomeSeer.PluginSdk.IHsController _hsController;

        private bool _showLegacyMenu;
		private bool _showLegacyDeviceConfigPage;

		private string TargetInterfaceKey => "zwg-target-interface-unique";
		private string ShowLegacyMenuKey => "zwg-show-legacy-menu";
		private string ShowLegacyDeviceConfigPageKey => "zwg-show-legacy-device-config-page";

		public static void SetController(HomeSeer.PluginSdk.IHsController controller)
		{
			_hsController = controller;
		}

		public string GetTargetInterfaceUnique()
		{
			// A blank cached unique reloads even inside the 15-minute window, so an empty value
			// never counts as cached; the flag getters below have no such check.
			if(!string.IsNullOrWhiteSpace(_targetInterfaceUnique))
			{
				if(DateTime.Now.Subtract(_lastConfigRequest).TotalMinutes <
					CacheTimeoutMinutes)
				{
					return _targetInterfaceUnique;
				}
			}
			LoadSettingsFromIni();
			return _targetInterfaceUnique;
		}

		public void SetTargetInterfaceUnique(string interfaceUnique)
		{
			if(string.IsNullOrWhiteSpace(interfaceUnique))
			{
				throw new ArgumentNullException(nameof(interfaceUnique), "Interface Unique cannot be NULL");
			}

			try
			{
				// The field is set before the save, so a failed SaveINISetting still leaves the
				// new value in memory until a later reload reads the INI again.
				_targetInterfaceUnique = interfaceUnique;
				_hsController.SaveINISetting("Settings", TargetInterfaceKey, interfaceUnique, "z-wave-gui.ini");
			}
			catch(Exception ex)
			{
				Logging.Log(ex, "Error while executing SaveINISetting");
			}
		}

		public bool GetShowLegacyMenu()
		{
			if(DateTime.Now.Subtract(_lastConfigRequest).TotalMinutes <
				CacheTimeoutMinutes)
			{
				return _showLegacyMenu;
			}
			LoadSettingsFromIni();
			return _showLegacyMenu;
		}

		public bool GetShowLegacyDeviceConfigPage()
		{
			if(DateTime.Now.Subtract(_lastConfigRequest).TotalMinutes <
				CacheTimeoutMinutes)
			{
				return _showLegacyDeviceConfigPage;
			}
			LoadSettingsFromIni();
			return _showLegacyDeviceConfigPage;
		}

		public void SetShowLegacyMenu(bool showLegacyMenu)
		{
            try
            {
                _showLegacyMenu = showLegacyMenu;
                // bool.ToString writes "True" or "False", which Convert.ToBoolean in
                // LoadSettingsFromIni reads back.
                _hsController.SaveINISetting("Settings", ShowLegacyMenuKey, showLegacyMenu.ToString(), "z-wave-gui.ini");
            }
            catch(Exception ex)
			{
				Logging.Log(ex, "Error while executing SaveINISetting");
			}
		}

		public void SetShowLegacyDeviceConfigPage(bool showLegacyDeviceConfigPage)
		{
			try
			{
				_showLegacyDeviceConfigPage = showLegacyDeviceConfigPage;
				_hsController.SaveINISetting("Settings", ShowLegacyDeviceConfigPageKey, showLegacyDeviceConfigPage.ToString(), "z-wave-gui.ini");
			}
			catch(Exception ex)
			{
				Logging.Log(ex, "Error while executing SaveINISetting");
			}
		}

        public void InvalidateCache()
        {
			// Backdating by 16 minutes puts the elapsed time past the 15-minute window, so the
			// next call to any getter reloads.
			_lastConfigRequest = DateTime.Now.Subtract(TimeSpan.FromMinutes(CacheTimeoutMinutes + 1.0));
        }

		private void LoadSettingsFromIni()
		{
			Dictionary<string, string> section = new Dictionary<string, string>();
			try
			{
                section = _hsController.GetIniSection("Settings", "z-wave-gui.ini");
                // The timestamp moves only on a successful read; when GetIniSection throws, the
                // cache stays stale and the next getter tries again.
                _lastConfigRequest = DateTime.Now;
            }
            catch(Exception ex)
			{
                Logging.Log(ex, "Error while executing GetIniSection");
            }

			// An empty section, whether from a failed read or a file with no settings, leaves
			// every current value untouched.
			if(section.Count == 0)
			{
				return;
			}

			if(section.ContainsKey(TargetInterfaceKey))
			{
				_targetInterfaceUnique = section[TargetInterfaceKey];
			}
			if(section.ContainsKey(ShowLegacyMenuKey))
			{
				try
				{
					// A value Convert.ToBoolean cannot parse is logged, and the previous flag is
					// kept.
					_showLegacyMenu = Convert.ToBoolean(section[ShowLegacyMenuKey]);
				}
				catch(Exception ex)
				{
					Logging.Log(ex, "Error while trying to parse the saved value for " + ShowLegacyMenuKey + " to boolean");
				}
			}
			if(section.ContainsKey(ShowLegacyDeviceConfigPageKey))
			{
				try
				{
					_showLegacyDeviceConfigPage = Convert.ToBoolean(section[ShowLegacyDeviceConfigPageKey]);
				}
				catch(Exception ex)
				{
					Logging.Log(ex, "Error while trying to parse the saved value for " + ShowLegacyDeviceConfigPageKey + " to boolean");
				}
			}
		}

    }
}
