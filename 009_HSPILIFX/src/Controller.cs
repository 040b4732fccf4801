/*
 * Connects HomeSeer to the LIFX client and keeps the table of known bulbs. HSPI gets the single
 * instance, sets HS and calls Init. Init creates the LIFX client and reloads saved device mappings
 * on a background task. After that, control events, device config pages, feature-page requests and
 * discovery all find their bulb through DeviceMappings, keyed by the MAC address stored on each
 * HomeSeer device. Shutdown drops the client, the mappings, the page registry and the HomeSeer
 * reference.
 */
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;
using LifxNet;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace HSPI_LIFX
{
    /// <summary>
    /// The controller is the primary interface between HomeSeer and the LIFX client
    /// 
    /// The controller is a singleton (single instance per process)
    /// 
    /// </summary>
    public class Controller
    {
        /// <summary>
        /// PLUGIN_ID is also the id passed to HomeSeer when feature pages are registered and when
        /// HSTarget writes log lines.
        /// </summary>
        public const string PLUGIN_ID = "LIFX";
        public const string PLUGIN_NAME = "LIFX";
        public const string INI_SECTION_LOGGING = "LOGGING";
        public const string INI_SECTION_DEVICES = "DEVICES";

        private static Controller s_objSingletonInstance = null; // singleton instance
        private static readonly object s_objLock = new object(); // used to ensure singleton thread safety
        private static readonly object s_pollLock = new object(); // used to ensure polling function executes only once

        private IHsController _hs; // A reference to the HomeSeer application
        private string _instance = "";
        private string _iniFile = "LIFX.ini";

        // Feature Pages that we manage
        private Dictionary<string, IFeaturePage> _featurePages = new Dictionary<string, IFeaturePage>();
        /// <summary>
        /// Set only by the background task in Init, and only to true when no saved mappings were
        /// loaded; GetPluginstatus reads it to decide which status to show.
        /// </summary>
        private bool _needsInitialSetup;

        /// <summary>
        /// Stays null until the background task started by Init has created the client, and becomes
        /// null again after Shutdown.
        /// </summary>
        public LifxClient Client { get; private set; }

        /// <summary>
        /// Keys are MAC address strings, the same value each HomeSeer device stores as its
        /// "mac_address" extra data, so a device ref can be turned into its mapping.
        /// </summary>
        public Dictionary<string, DeviceMapping> DeviceMappings { get; set; } = new Dictionary<string, DeviceMapping>();

        // Use the GetInstance() factory function to obtain the singleton object
        private Controller() { }

        /// <summary>
        /// Factory method that returns an singleton instance
        /// </summary>
        /// <returns></returns>
        public static Controller GetInstance()
        {
            // This is the actual singleton initialization
            if (s_objSingletonInstance == null)
            {
                // The outer null check skips the lock once the instance exists. The inner check
                // stops a second instance being built when two threads both pass the outer check
                // before either has assigned it.
                lock (s_objLock)
                {
                    if (s_objSingletonInstance == null)
                    {
                        s_objSingletonInstance = new Controller();
                    }
                }
            }

            // Return some instance of a singleton
            return s_objSingletonInstance;
        }

        public JuiSettingsPages SettingsPages { get; protected set; } = null;

        /// <summary>
        /// The HomeSeer application
        /// </summary>
        public IHsController HS { get => _hs;
            set
            {
                _hs = value;
            }
        }
        public string Instance { get => _instance;
            set
            {
                _instance = value;
                // An empty Instance keeps the current file name. A non-empty one gives LIFX_
                // followed by the Utils.RemoveNonAlphanum result, plus .ini.
                if (_instance != "")
                {
                    _iniFile = "LIFX_" + Utils.RemoveNonAlphanum(_instance) + ".ini";
                }
            }
        }

        public string IniFile { get => _iniFile; }
        public bool NeedsInitialSetup { get => _needsInitialSetup; set => _needsInitialSetup = value; }

        /// <summary>
        /// Returns an empty string on success, or the exception text if setup throws. The LIFX
        /// client is created on a background task, so Init returns before Client and DeviceMappings
        /// are filled.
        /// </summary>
        public string Init()
        {
            string result = "";

            try
            {

                Logger.Init();
                Logger.LogInfo("{0} version {1}", PLUGIN_NAME, System.Reflection.Assembly.GetEntryAssembly().GetName().Version);

                SettingsPages = new JuiSettingsPages();

                // Register feature pages (stand-alone webpages) with HomeSeer
                RegisterFeaturePage(new ManageDevicesPage());

                // The task is not awaited. Errors inside it are logged in its own catch and never
                // reach Init's result.
                Task.Run(async () =>
                {
                    try
                    {
                        string localIP = HS.GetIpAddress();
                        Logger.LogDebug("Creating LIFX Client with local IP = " + localIP);
                        Client = await LifxClient.CreateAsync(localIP);

                        // Add throws on a duplicate MAC address. The catch below then stops the
                        // loop, so earlier entries stay loaded and NeedsInitialSetup is not
                        // updated.
                        foreach (var dev in DeviceMapping.CreateExisitngLifxDevices())
                        {
                            DeviceMappings.Add(dev.MacAddress, dev);
                        }

                        // True only when nothing was restored. This makes the status page point
                        // the user to Manage Devices.
                        NeedsInitialSetup = DeviceMappings.Count == 0;
                    }
                    catch (Exception exc)
                    {
                        Logger.LogError(exc.Message);
                        Logger.LogTrace(exc.ToString());
                    }
                });

                Logger.LogDebug("Initialized");
            }
            catch (Exception e)
            {
                result = e.ToString();
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
            
            return result;
        }

        /// <summary>
        /// Logs before Logger.Shut so the shutdown message is still written. Clearing _featurePages
        /// means a later Init registers the pages with HomeSeer again, because RegisterFeaturePage
        /// checks only this dictionary.
        /// </summary>
        public void Shutdown()
        {
            try
            {
                Logger.LogInfo($"Shutting Down plug-in");

                // Remove all custom feature pages
                _featurePages.Clear();

                Client = null;
                DeviceMappings.Clear();

                Logger.Shut();

                _hs = null;

            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// Keyed on page.Name. If a page with the same name is already held, the call does nothing
        /// and HomeSeer is not asked to register it again.
        /// </summary>
        private void RegisterFeaturePage(IFeaturePage page)
        {
            if (!_featurePages.ContainsKey(page.Name))
            {
                HS.RegisterFeaturePage(PLUGIN_ID, page.Name, page.Title);
                _featurePages.Add(page.Name, page);
            }
        }

        /// <summary>
        /// HomeSeer is told to unregister the page only when it was actually removed from the local
        /// dictionary.
        /// </summary>
        private void UnregisterFeaturePage(IFeaturePage page)
        {
            if (_featurePages.Remove(page.Name))
            {
                HS.UnregisterFeaturePage(PLUGIN_ID, page.Name);
            }
        }

        #region "JUI Settings Page Management"

        public SettingsCollection GetJuiSettingsPages()
        {
            return SettingsPages.GetPages();
        }

        public bool SaveJuiSettingsPage(Page pageDelta)
        {
            return SettingsPages.SavePage(pageDelta);
        }

        #endregion

        /// <summary>
        /// Shows an info message with a link to the Manage Devices feature page while initial setup
        /// is needed. Otherwise it reports OK.
        /// </summary>
        public PluginStatus GetPluginstatus()
        {
            return NeedsInitialSetup
                ? PluginStatus.Info("Go to the <a href='/LIFX/manage-devices.html'>\"Manage Devices\" page</a> to discover LIFX devices")
                : PluginStatus.Ok();
        }

        /// <summary>
        /// Groups events by target MAC address so each mapping gets one batch. For example, three
        /// events where two target bulb A and one targets bulb B give two ControlDevice calls: one
        /// with two events and one with one. Exceptions are logged and not passed back.
        /// </summary>
        public void ControlDevices(List<ControlEvent> controlEvents)
        {
            try
            {
                Dictionary<string, List<ControlEvent>> macAddrToEvents = new Dictionary<string, List<ControlEvent>>();
                foreach (var ctrlEvent in controlEvents)
                {
                    string macAddr = Utils.GetExtraData(ctrlEvent.TargetRef, "mac_address");
                    if (!macAddrToEvents.ContainsKey(macAddr)) macAddrToEvents[macAddr] = new List<ControlEvent>();
                    macAddrToEvents[macAddr].Add(ctrlEvent);
                }
                foreach (var item in macAddrToEvents)
                {
                    if (DeviceMappings.ContainsKey(item.Key))
                    {
                        // Events for a MAC with no mapping are logged and dropped. The other
                        // groups are still processed.
                        DeviceMappings[item.Key].ControlDevice(item.Value);
                    } else
                    {
                        Logger.LogError("Cannot find device mapping for " + item.Key);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        /// <summary>
        /// An unknown page returns an error string. If the page itself throws, the result stays
        /// empty rather than holding an error message.
        /// </summary>
        public string GetHtmlFragment(string page, string fragment)
        {
            string result = "";

            try
            {
                Logger.LogDebug("GetHtmlFragment page={0}, fragment={1}", page, fragment);
                if (_featurePages.ContainsKey(page))
                {
                    result = _featurePages[page].GetHtmlFragment(fragment);
                }
                else
                {
                    result = "error: unknown page " + page;
                }

            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }

            return result;
        }

        /// <summary>
        /// Unlike GetHtmlFragment, a thrown exception returns "error: " plus its message, so the
        /// caller still gets a reply.
        /// </summary>
        public string PostBackProc(string page, string data, string user, int userRights)
        {
            string result = "";

            try
            {
                Logger.LogDebug("PostBackProc page={0}, data={1}", page, data);
                if (_featurePages.ContainsKey(page))
                {
                    result = _featurePages[page].PostBackProc(data, user, userRights);
                }
                else
                {
                    result = "error: unknown page " + page;
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
                result = "error: " + e.Message;
            }

            return result;
        }

        /// <summary>
        /// Returns an empty string when the device has no mapping or when the lookup throws.
        /// </summary>
        public string GetJuiDeviceConfigPage(int deviceRef)
        {
            string result = "";
            try
            {
                string macAddress = Utils.GetExtraData(deviceRef, "mac_address");
                if (DeviceMappings.ContainsKey(macAddress))
                {
                    result = DeviceMappings[macAddress].GetJuiConfigPage();
                }
                return result;

            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
                return result;
            }
        }

        /// <summary>
        /// Returns false when the device has no mapping or the call throws. Otherwise it passes on
        /// the mapping's own result.
        /// </summary>
        public bool OnJuiConfigPageChange(Page deviceConfigPage, int deviceRef)
        {
            bool result = false;
            try
            {
                string macAddress = Utils.GetExtraData(deviceRef, "mac_address");
                if (DeviceMappings.ContainsKey(macAddress))
                {
                    result = DeviceMappings[macAddress].OnJuiConfigPageChange(deviceConfigPage);
                }
                return result;
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
                return result;
            }
        }

        /// <summary>
        /// Runs discovery for a fixed time, then handles each found device in turn. Non-bulbs are
        /// skipped. A known bulb has its mapping updated and re-initialised. A new bulb gets a
        /// mapping, is initialised, has its HomeSeer device created and is added. Every bulb
        /// handled is saved to the ini file. It returns false if anything throws, and bulbs handled
        /// before the exception keep their changes.
        /// </summary>
        public bool DiscoverDevices()
        {
            bool ok = true;
            try
            {
                Client.StartDeviceDiscovery();
                // Blocks the calling thread for 15 seconds while discovery runs. A post-back that
                // triggers discovery waits at least that long.
                Thread.Sleep(15000);
                Client.StopDeviceDiscovery();

                // Create a Device for each discovered bulb that doesn't already exist
                foreach (var device in Client.Devices)
                {
                    // Only LightBulb instances can be mapped. Any other device type is logged as a
                    // warning and skipped.
                    var bulb = device as LightBulb;
                    if (bulb == null)
                    {
                        Logger.LogWarning("ignoring device " + device.MacAddressName + " at " + device.HostName + " because it is not a light bulb");
                        continue;
                    }

                    DeviceMapping dm;
                    if (DeviceMappings.ContainsKey(device.MacAddressName))
                    {
                        dm = DeviceMappings[device.MacAddressName];
                        dm.UpdateDevice(bulb);

                        // GetAwaiter().GetResult() blocks until Init finishes, so the mapping is
                        // initialised before it is saved.
                        Task.Run(async () =>
                        {
                            await dm.Init();
                        }).GetAwaiter().GetResult();
                    }
                    else
                    {
                        dm = new DeviceMapping(bulb);
                        Task.Run(async () =>
                        {
                            await dm.Init();
                        }).GetAwaiter().GetResult();
                        // Runs only after Init has completed, then stores the mapping under its
                        // MAC address so later control events can find it.
                        dm.CreateUpdateHsDevice(false);
                        DeviceMappings[dm.MacAddress] = dm;
                    }
                    // Runs for both new and existing bulbs, so a changed host or label is written
                    // back.
                    dm.SaveToIni();
                }
            }
            catch (Exception exc)
            {
                // Logs the full exception text. The caller only receives false.
                ok = false;
                Logger.LogError(exc.ToString());
            }
            return ok;
        }
    }
}
