/*
 * Holds the plug-in's process-wide state in a lazily created singleton: the HomeSeer API handle,
 * the ini file name, hub controllers keyed by hub id, and feature pages keyed by file name. HSPI
 * must set HS before calling Init, because Init reads the poll interval and registers pages
 * through it. Init loads the saved hubs and initialises them on a background task, adding each one
 * to Hubs under a lock. Page requests are routed by page name, and control events by the feature's
 * hub_id extra data, to the matching page or hub. Shutdown stops polling, shuts each hub and
 * empties both maps.
 */
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

namespace HSPI_HarmonyHub
{
    internal class Controller
    {
        private static Controller s_objSingletonInstance = null;
        private static readonly Object s_objLock = new Object();
        public const string PLUGIN_NAME_SHORT = "HarmonyHub";
        public const string PLUGIN_NAME_LONG = "Harmony Hub";
        private static readonly object s_pollLock = new Object();

        public const string INI_SECTION_GENERAL = "GENERAL";
        public const string INI_SECTION_HUBS = "HUBS";
        private Timer _pollTimer;
        private int _pollInterval;

        public static Controller GetInstance()
        {
            // The outer null test avoids taking the lock once the instance exists. The inner test,
            // inside the lock, stops two threads that both saw null from each creating an
            // instance.
            if (s_objSingletonInstance == null)
            {
                lock (s_objLock)
                {
                    if (s_objSingletonInstance == null)
                    {
                        s_objSingletonInstance = new Controller();
                    }
                }
            }

            return s_objSingletonInstance;
        }

        /// <summary>
        /// HomeSeer API object
        /// </summary>
        private IHsController _hs = null;
        private String _instance = ""; // Instances let you run multiple Harmony Hub plugins in HomeSeer. They share the same code but read and write to different .ini files
        private String _iniFile = "HarmonyHub.ini";
        /// <summary>
        /// Keyed by HubController.Id. Code here, in AddHubPage and in HSPI locks on this dictionary
        /// itself for reads and writes, because Init's background task and AddHubPage add entries
        /// while control events and page requests may be reading it.
        /// </summary>
        public Dictionary<string, HubController> Hubs = new Dictionary<string, HubController>();
        /// <summary>
        /// Keyed by page file name, for example "add-hub.html". Dictionary.Add throws if the same
        /// name is registered twice.
        /// </summary>
        private Dictionary<string, IFeaturePage> _featurePages = new Dictionary<string, IFeaturePage>();
        /// <summary>
        /// Starts true, so the status message points to the add-hub page until a hub exists.
        /// </summary>
        private bool _needsInitialSetup = true;

        private Controller()
        {
        }

        public JuiSettingsPages SettingsPages { get; protected set; }

        public IHsController HS
        {
            get { return _hs; }
            set { _hs = value; }
        }

        public string Instance
        {
            get { return _instance; }
            set
            {
                _instance = value;
                // Only a non-empty value changes the file name. An empty value keeps whichever
                // name was set before.
                if (_instance != "")
                {
                    _iniFile = "HarmonyHub_" + Utils.RemoveNonAlphanum(_instance) + ".ini";
                }
            }
        }

        public string IniFile
        {
            get { return _iniFile; }
        }

        public bool NeedsInitialSetup
        {
            get { return _needsInitialSetup; }
            set
            {
                // ManageHubsPage is registered only on the true-to-false change. Assigning false
                // again leaves it alone, which avoids a duplicate-key throw in
                // RegisterFeaturePage.
                if (!value && _needsInitialSetup) // NeedsInitialSetup transition from 1 to 0
                    RegisterFeaturePage(new ManageHubsPage());
                _needsInitialSetup = value;
            }
        }

        public int PollInterval
        {
            get { return _pollInterval; }
            set
            {
                // The value is saved through _hs, so HS must already be set. The timer interval is
                // in milliseconds: a value of 2 minutes gives 2 × 60000 = 120000 ms. A value of
                // zero or below stops the timer.
                _pollInterval = value;
                _hs.SaveINISetting(INI_SECTION_GENERAL, "poll_interval", _pollInterval.ToString(), IniFile);
                if (_pollTimer != null)
                {
                    if (_pollInterval > 0)
                    {
                        _pollTimer.Interval = _pollInterval * 60000;
                        _pollTimer.Start();
                    }
                    else
                    {
                        _pollTimer.Stop();
                    }
                }
            }
        }

        public string Init()
        {
            string result = "";
            try
            {
                Logger.Init(); // moved above in case we get errors to show
                Logger.LogInfo("{0} version {1}", new object[]{PLUGIN_NAME_SHORT, System.Reflection.Assembly.GetEntryAssembly().GetName().Version});
                // The value defaults to "2" when the key is absent. Convert.ToInt32 throws on
                // non-numeric text, and that exception is caught below and returned as the error
                // string.
                _pollInterval = Convert.ToInt32(_hs.GetINISetting(INI_SECTION_GENERAL, "poll_interval", "2", IniFile));
                SettingsPages = new JuiSettingsPages();
                // Registering this page here means it is available even when saved hubs exist.
                RegisterFeaturePage(new AddHubPage()); // Must remain as a feature Page - it is displayed if pollInterval<=0

                List<HubController> hubs = HubController.CreateExisitngHubControllers();
                // Because the flag starts true, a non-empty hub list sets it to false here, which
                // also registers ManageHubsPage. An empty list leaves it true.
                NeedsInitialSetup = hubs.Count() == 0;
                // Init returns before the hubs are ready, so Hubs fills up gradually. Until a hub
                // is added, SetControlValue drops the events meant for it.
                System.Threading.Tasks.Task.Run(() =>
                {
                    // time-consuming tasks async, as HomeSeer will timeout after ~30 seconds
                    foreach (HubController hubController in hubs)
                    {
                        hubController.Init();
                        lock (Hubs)
                            Hubs[hubController.Id] = hubController;
                    }
                });
                Logger.LogDebug("Initialized");
            }
            catch (Exception ex)
            {
                // A non-empty return value holds the full exception text. An empty string means
                // Init succeeded.
                result = ex.ToString();
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return result;
        }

        public void Shutdown()
        {
            try
            {
                Logger.LogInfo("Shutting Down plug-in");
                // Polling is stopped first, so no timer callback runs while the hubs are being
                // shut.
                StopPolling();
                lock (Hubs)
                {
                    foreach (HubController hubController in Hubs.Values)
                        hubController.Shut();
                    // Hubs is cleared inside the same lock, so no other caller can see a hub that
                    // has already been shut.
                    Hubs.Clear();
                }
                _featurePages.Clear();
                Logger.Shut();
                _hs = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        private void RegisterFeaturePage(IFeaturePage page)
        {
            // The page is added locally before HomeSeer is told. A duplicate name throws here,
            // before the HomeSeer call.
            _featurePages.Add(page.Name, page);
            HS.RegisterFeaturePage(PLUGIN_NAME_SHORT, page.Name, page.Title);
        }

        public SettingsCollection GetJuiSettingsPages()
        {
            return SettingsPages.GetPages();
        }

        public bool SaveJuiSettingsPage(Page pageDelta)
        {
            return SettingsPages.SavePage(pageDelta);
        }

        public PluginStatus GetPluginstatus()
        {
            if (NeedsInitialSetup)
                return PluginStatus.Info("Go to the <a href='/HarmonyHub/add-hub.html'>\"Add New Hub\" page</a> for initial setup");
            else
                return PluginStatus.Ok();
        }

        private void StartPolling()
        {
            var task = new System.Threading.Tasks.Task(() =>
            {
                OnPollTimerEvent(null, null);
            });
            task.Start();

            if (_pollTimer == null)
            {
                _pollTimer = new Timer();
                // With AutoReset off, each tick fires once. OnPollTimerEvent then restarts the
                // timer in its finally block, re-reading _pollInterval each time, so one run
                // finishes before the next is scheduled.
                _pollTimer.AutoReset = false;
                _pollTimer.Elapsed += new ElapsedEventHandler(OnPollTimerEvent);

            }
            if (_pollInterval > 0)
            {
                _pollTimer.Interval = _pollInterval * 60000;
                _pollTimer.Start();
            }
        }

        private void StopPolling()
        {
            if (_pollTimer != null)
            {
                _pollTimer.Stop();
                // Setting the timer to null also stops a callback that is already running from
                // restarting it, because its finally block checks for null.
                _pollTimer = null;
            }
        }

        private void OnPollTimerEvent(object sender, ElapsedEventArgs e)
        {
            try
            {
                lock (s_pollLock) // To avoid tOnRefreshTimerEvent overlaps
                {
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            finally
            {
                if (_pollInterval > 0 && _pollTimer != null)
                {
                    _pollTimer.Interval = _pollInterval * 60000;
                    _pollTimer.Start();
                }
            }
        }
        public void HSEvent(Constants.HSEvent eventType, object[] parms)
        {
            try
            {
                if (eventType != Constants.HSEvent.CONFIG_CHANGE)
                    return;
                if (parms.Length < 2 || (int)parms[1] != 1) // 1 - Device Changed
                    return;
            }
            catch (Exception ex)
            {
                Logger.LogError("HSEvent callback. " + ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        public void SetControlValue(ControlEvent cc)
        {
            try
            {
                // Device refs are skipped. Only feature refs are looked up and routed to a hub.
                if (_hs.IsRefDevice(cc.TargetRef))
                    return;

                HsFeature f = _hs.GetFeatureByRef(cc.TargetRef);
                if (f == null)
                    return;

                // The feature's "hub_id" extra data selects the hub. A feature whose hub is not in
                // Hubs, for example while Init's background task is still running, is ignored.
                string hubId = Utils.GetExtraData(f, "hub_id");
                lock (Hubs)
                {
                    if (Hubs.ContainsKey(hubId))
                        Hubs[hubId].ControlFeature(cc);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        public string GetHtmlFragment(string page, string fragment)
        {
            string result = "";
            try
            {
                Logger.LogDebug("GetHtmlFragment page={0}, fragment={1}", page, fragment);

                // An unknown page name returns an error string instead of throwing. If the page
                // itself throws, the exception is logged and an empty string is returned.
                if (_featurePages.ContainsKey(page))
                    result = _featurePages[page].GetHtmlFragment(fragment);
                else
                    result = "error: unknown page " + page;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return result;
        }

        public string PostBackProc(string page, string data, string user, int userRights)
        {
            string result = "";
            try
            {
                Logger.LogDebug("PostBackProc page={0}, data={1}", page, data);

                // "manage-hubs" is found here only after NeedsInitialSetup has turned false.
                // Before that, its postbacks get the unknown-page error.
                if (_featurePages.ContainsKey(page))
                    result = _featurePages[page].PostBackProc(data, user, userRights);
                else
                    result = "error: unknown page " + page;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return result;
        }
    }
}
