/*
 * Connects the plug-in to HomeSeer. Initialize hands the host to the shared Controller and starts
 * it, then registers the back-end and front-end pages. PostBackProc routes each post to the
 * matching page object by name and turns any exception into a JSON error the page can show.
 * OnShutdown stops the controller.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HSPI_ZigbeePlus.FeaturePages;
using System;
using System.Collections.Generic;

namespace HSPI_ZigbeePlus
{
    /// <summary>
    /// Plugin entry class: starts the controller and serves the two Zigbee2MQTT feature pages.
    /// </summary>
    public class HSPI : AbstractPlugin
    {
        public override string Id => Controller.PLUGIN_NAME_SHORT;

        public override string Name => "Zigbee Plus";

        protected override string SettingsFileName => Controller.IniFile;

        /// <summary>
        /// Keyed by each page's FileName, which is the page name PostBackProc receives.
        /// </summary>
        private Dictionary<string, AbstractFeaturePage> FeaturePages { get; set; } = new Dictionary<string, AbstractFeaturePage>();

        private Controller Controller => Controller.GetInstance();

        protected override void Initialize()
        {
            // HS must be set before Init, which reads the INI settings through it.
            Controller.HS = HomeSeerSystem;
            Controller.Init();

            foreach (AbstractFeaturePage page in new AbstractFeaturePage[] { new Z2MBackEndPage(), new Z2MFrontEndPage() })
            {
                // Dictionary.Add throws if two pages share a FileName.
                FeaturePages.Add(page.FileName, page);
                HomeSeerSystem.RegisterFeaturePage(Id, page.FileName, page.Title);
            }
        }

        protected override void OnShutdown()
        {
            Controller.Shutdown();
        }

        public override string PostBackProc(string page, string data, string user, int userRights)
        {
            if (!FeaturePages.ContainsKey(page))
            {
                return JsonError.CreateJson("Page " + page + " does not exist in plugin " + Name);
            }

            // An exception thrown by a page is logged and returned to the page as a JSON error
            // instead of propagating to HomeSeer.
            try
            {
                return FeaturePages[page].PostBackProc(data, user, userRights);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                return JsonError.CreateJson("Error during POST to " + page + " - " + ex.Message);
            }
        }
    }
}
