/*
 * Builds the Basic settings page from three views: a radio list of enabled Z-Wave interfaces and
 * two legacy-page toggles. It pulls their values from the interface, config and Z-Wave data
 * singletons. Each view builder catches its own failures and returns a label in place of the
 * control, so one failing source does not stop the page. GetBasicSettingsPage stamps the build
 * time, and IsCacheValid reports whether that build is under five minutes old. InvalidateCache
 * backdates the stamp to force IsCacheValid false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using QuareVio;

namespace HSPI_ZWaveGui.Model.Data
{
    public class SettingsDataStore
    {
	    private static SettingsDataStore _singleInstance;
	    /// <summary>
	    /// Set five minutes in the past so that IsCacheValid is false until the first page build.
	    /// </summary>
	    private DateTime _lastPageBuild = DateTime.Now.Subtract(TimeSpan.FromMinutes(CacheTimeoutMinutes));
	    private const double CacheTimeoutMinutes = 5.0;

	    const string BasicSettingsPageId = "basic-settings-page";
	    const string BasicSettingsPageName = "Basic";

	    private const string TargetInterfaceViewName = "Target Z-Wave Interface";
	    private const string NoInterfacesViewId = "no-interfaces-lbl";
	    private static string NoInterfacesText => "No enabled Z-Wave interfaces detected. Make sure your Z-Wave Service is configured correctly and restart this plugin.";
	    private static LabelView NoInterfacesLabel => new LabelView(NoInterfacesViewId, NoInterfacesText);

	    private const string ShowLegacyMenuViewName = "Show Legacy Z-Wave Menu";
	    private const string ErrorShowLegacyViewId = "error-show-menu-lbl";

	    private const string ShowLegacyDeviceConfigPageViewName = "Show Legacy Z-Wave Device Config Page";
	    private const string ErrorShowLegacyDeviceConfigPageViewId = "error-show-device-config-page-lbl";

	    public static SettingsDataStore GetInstance()
	    {
		    if(_singleInstance == null)
		    {
			    _singleInstance = new SettingsDataStore();
		    }

		    return _singleInstance;
	    }

        private static ZWaveInterfaceDataStore InterfaceDataStore => ZWaveInterfaceDataStore.GetInstance();
        private static ConfigDataStore ConfigDataService => ConfigDataStore.GetInstance();
	    private static ZWaveDataService ZWaveService => ZWaveDataService.GetInstance();

        private static string TargetInterfaceViewId => "zwg-target-interface-index";

	    private static string ShowLegacyMenuViewId => "zwg-show-legacy-menu";

	    private static string ShowLegacyDeviceConfigPageViewId => "zwg-show-legacy-device-config-page";

	    public bool IsCacheValid => DateTime.Now.Subtract(_lastPageBuild).TotalMinutes <
	                                CacheTimeoutMinutes;

	    /// <summary>
	    /// Expression-bodied, so each access builds a new factory and queries every data source
	    /// again.
	    /// </summary>
	    public PageFactory BasicSettingsPageFactory =>
		PageFactory
			.CreateSettingsPage(BasicSettingsPageId, BasicSettingsPageName)
			.WithView(GetInterfaceSelectList())
			.WithView(GetShowLegacyMenuToggle())
			.WithView(GetShowLegacyDeviceConfigPageToggle());

		public Page GetBasicSettingsPage()
		{
			_lastPageBuild = DateTime.Now;
			return BasicSettingsPageFactory.Page;
		}

        public void InvalidateCache()
        {
            _lastPageBuild = DateTime.Now.Subtract(TimeSpan.FromMinutes(CacheTimeoutMinutes + 1.0));
        }

        private static AbstractView GetInterfaceSelectList()
        {
			try
			{
				// HasEnabledInterfaces may block while it fetches the interface list once its own
				// two-minute cache has expired.
				if (!InterfaceDataStore.HasEnabledInterfaces())
				{
					return NoInterfacesLabel;
				}
			}
			catch (Exception ex)
			{
				Logging.Log(ex, "Error while executing GetInterfaceSelectList");
				return NoInterfacesLabel;
			}

            var optionMap = new Dictionary<string, string>();

            // With no target interface resolved, the empty unique matches nothing and
            // selectedIndex stays -1.
            var targetUnique = InterfaceDataStore.TargetInterface?.Unique ?? "";
			var selectedIndex = -1;
			var globalIndex = 0;

			try
			{
				// selectedIndex is the target's position in sorted-by-unique order, the same order
				// SetTargetInterfaceByIndex uses to turn an index back into an interface. With
				// enabled uniques "b", "c", "a" and target "c", the loop visits a, b, c and sets
				// selectedIndex to 2.
				foreach(var zwaveInterface in InterfaceDataStore.SortedEnabledInterfaces)
				{
					optionMap.Add(zwaveInterface.Value.Unique, zwaveInterface.Value.ToString());
					if(zwaveInterface.Value.Unique == targetUnique)
					{
						selectedIndex = globalIndex;
					}

					globalIndex++;
				}
			}
			catch(Exception ex)
			{
				Logging.Log(ex, "Error while executing GetInterfaceSelectList");
				return NoInterfacesLabel;
			}

			if(optionMap.Count == 0)
			{
				return NoInterfacesLabel;
			}

            // Both lists come from one dictionary, so the label at each position pairs with the
            // unique at the same position.
            var valuesList = optionMap.Values.ToList();
            var keysList = optionMap.Keys.ToList();

            return new SelectListView(
                TargetInterfaceViewId,
                TargetInterfaceViewName,
                valuesList,
                keysList,
                ESelectListType.RadioList,
                selectedIndex
            );
        }

		private static AbstractView GetShowLegacyMenuToggle()
		{
			try
			{
				// The value comes through ZWaveDataService from ConfigDataStore, which may reload
				// the INI; any exception replaces the toggle with a label carrying the error text.
				var setValue = ZWaveService.GetShowLegacyMenu();
				return new ToggleView(ShowLegacyMenuViewId, ShowLegacyMenuViewName, setValue);
			}
			catch(Exception ex)
			{
                Logging.Log(ex, "Error while executing GetShowLegacyMenuToggle");
                return new LabelView(ErrorShowLegacyViewId,
					"Error while executing GetShowLegacyMenuToggle - " + ex.Message);
            }
		}

		private static AbstractView GetShowLegacyDeviceConfigPageToggle()
		{
			try
			{
				var setValue = ZWaveService.GetShowLegacyDeviceConfigPage();
				return new ToggleView(ShowLegacyDeviceConfigPageViewId, ShowLegacyDeviceConfigPageViewName, setValue);
			}
			catch(Exception ex)
			{
				Logging.Log(ex, "Error while executing GetShowLegacyDeviceConfigPageToggle");
				return new LabelView(ErrorShowLegacyDeviceConfigPageViewId,
					"Error while executing GetShowLegacyDeviceConfigPageToggle - " + ex.Message);
            }
		}
	}
}
