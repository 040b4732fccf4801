/*
 * Acts as the single shared hub between HomeSeer and the Tuya cloud client. Init reads settings
 * from the plug-in's INI file and builds a client from the stored access token. A background task
 * then reads the user's cloud devices, fetches their specifications and keeps one DeviceMapping
 * per device id. HomeSeer calls and pushed open messages are routed to the mapping found by device
 * id, and web requests to the feature page found by page name. A one-shot timer re-reads all
 * devices every PollInterval minutes, and the client's token event saves the token and flips
 * NeedsInitialSetup. HS must be set before Init; otherwise Init's INI reads throw and Init returns
 * the exception text.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Web;
using TuyaApi;
using Timer = System.Timers.Timer;

namespace HSPI_Tuya
{
    /// <summary>
    /// Reached only through GetInstance, so the pages, Utils and SerializableDevice all share the
    /// same HS reference, device list and mappings.
    /// </summary>
    class Controller
    {
        // static singleton instance
        static Controller s_objSingletonInstance = null;
        /// <summary>
        /// Guards only the creation of the single instance in GetInstance.
        /// </summary>
        static readonly object s_objLock = new object();
        /// <summary>
        /// Taken only by OnPollTimerEvent, so two timer callbacks never run a status loop at the
        /// same time.
        /// </summary>
        static readonly object s_pollLock = new object();

        // singleton pattern
        public static Controller GetInstance()
        {
            // The outer check skips the lock once the instance exists; the inner check under the
            // lock stops two first callers from each creating one.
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

        public const string PLUGIN_NAME_SHORT = "Tuya";
        public const string PLUGIN_NAME_LONG = "Tuya";
        public const string INI_SECTION_GENERAL = "GENERAL";
        public const string INI_SECTION_TUYA = "TUYA";
        public const string INI_SECTION_DEVICES = "DEVICES";
        public const string IMAGES_PLUGIN_DIR = "Tuya/images/";
        public const string IMAGES_HS_DIR = "images/HomeSeer/status/";
        /// <summary>
        /// Key names in the TUYA and DEVICES sections of IniFile, read back by InitClient and
        /// LoadSelectedDevicesFromIni.
        /// </summary>
        public const string AccessTokenId = "accesstoken";
        public const string RegionId = "region";
        public const string SchemaId = "schema";
        public const string SelectedDevicesId = "selected";
        private string _instance = "";
        private string _iniFile = "Tuya.ini";
        /// <summary>
        /// Keyed by IFeaturePage.Name; GetHtmlFragment and PostBackProc look pages up here by the
        /// page name HomeSeer sends.
        /// </summary>
        private Dictionary<string, IFeaturePage> _featurePages = new Dictionary<string, IFeaturePage>();

        private const string ClientId = "YOUR_CLIENT_ID";
        private const string Secret = "YOUR_CLIENT_SECRET";

        /// <summary>
        /// The two values Schema is expected to hold; InitClient falls back to HSMobileSchema when
        /// the INI has no schema.
        /// </summary>
        public const string HSMobileSchema = "homeseersmarths4";
        public const string TuyaSmartSchema = "tuyasmart";

        private IHsController _hs;
        private ERegion _region;
        private string _schema;
        /// <summary>
        /// Starts true, so the first non-empty token reported by TokenUpdatedEventHandler registers
        /// the device pages.
        /// </summary>
        private bool _needsInitialSetup = true;
        private bool _globalTempScaleF;
        private Timer _pollTimer;
        /// <summary>
        /// In minutes; zero or less turns background polling off.
        /// </summary>
        private int _pollInterval;
        private AuthorizePage _authorizePage;
        /// <summary>
        /// The list from the last ReadDevices call; it is replaced, not merged, on each read.
        /// </summary>
        List<Device> _devices = new List<Device>();
        /// <summary>
        /// Device ids chosen for import, persisted as one comma-separated INI value.
        /// </summary>
        HashSet<string> _selectedDevices = new HashSet<string>();
        /// <summary>
        /// Keyed by Tuya device id; this class only adds entries, so a mapping outlives its
        /// device's absence from a later read.
        /// </summary>
        private Dictionary<string, DeviceMapping> _deviceMappings = new Dictionary<string, DeviceMapping>();
        /// <summary>
        /// Created by InitClient and set to null by ShutClient; most members here dereference it
        /// without a null check.
        /// </summary>
        private TuyaClient _client;

        public Categories Categories { get; private set; }

        /// <summary>
        /// Private so that GetInstance is the only way to get an instance.
        /// </summary>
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
            get
            {
                return _instance;
            }
            set
            {
                _instance = value;
                // A non-empty name gets its own INI file; for example "My Home!" becomes
                // "Tuya_MyHome.ini". Setting "" keeps the last file name. Settings that Init has
                // already read came from the earlier file.
                if (_instance != "")
                    _iniFile = "Tuya_" + Utils.RemoveNonAlphanum(_instance) + ".ini";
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
                // Registers the device pages on the true-to-false transition; RegisterFeaturePage
                // keeps pages already registered by an earlier sign-in.
                if (!value && _needsInitialSetup) // going online
                {
                    RegisterFeaturePage(new ManageDevicesPage());
                    // Registered with noMenuLink, so this page gets no HomeSeer menu entry but is
                    // still reachable through GetHtmlFragment and PostBackProc.
                    RegisterFeaturePage(new CloudStatusUpdatePage(), true);
                }
                _needsInitialSetup = value;
            }
        }

        public ERegion Region
        {
            get { return _region; }
            set
            {
                // Saved and sent to the client only when the value changes; with no client yet,
                // InitClient later reads the saved value back.
                if (_region != value)
                {
                    _region = value;
                    _hs.SaveINISetting(INI_SECTION_TUYA, RegionId, _region.ToString(), IniFile);
                    if (_client != null)
                    {
                        Client.Region = _region;
                    }
                }
            }
        }

        public string Schema
        {
            get { return _schema; }
            set
            {
                if (_schema != value)
                {
                    _schema = value;
                    // Persisted so the next InitClient picks it up; GetAuthorizationUrl passes the
                    // current value into the sign-in link.
                    _hs.SaveINISetting(INI_SECTION_TUYA, SchemaId, _schema, IniFile);
                    // Force new login if we were already logged in
                    if (_client != null)
                    {
                        Client.AccessToken = null;
                    }
                }
            }
        }

        public int PollInterval
        {
            get { return _pollInterval; }
            set
            {
                // Saved even when unchanged. Before the first StartPolling the timer is null, so
                // the value is only stored and StartPolling applies it later.
                _pollInterval = value;
                _hs.SaveINISetting(INI_SECTION_GENERAL, "poll_interval", _pollInterval.ToString(), IniFile);
                if (_pollTimer != null)
                {
                    if (_pollInterval > 0) // polling on
                    {
                        // Minutes converted to timer milliseconds, e.g. 5 gives 300000.
                        _pollTimer.Interval = _pollInterval * 60000;
                        _pollTimer.Start();
                    }
                    else // polling off
                    {
                        _pollTimer.Stop();
                    }
                }
            }
        }

        public List<Device> Devices { get { return _devices; } }
        public TuyaClient Client { get { return _client; } }

        /// <summary>
        /// Returns "" on success, or the exception text if any step throws. A failing step skips
        /// every step after it.
        /// </summary>
        public string Init()
        {
            var returnString = "";
            try
            {
                Logger.Init();

                Logger.LogInfo("{0} version {1}", PLUGIN_NAME_LONG, Assembly.GetEntryAssembly().GetName().Version);

                // Enable newer TLS versions
                ServicePointManager.SecurityProtocol |=
                    SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                // start the JUI pages (settings menu)
                SettingsPages = new JuiSettingsPages();

                // setup the authorize page
                _authorizePage = new AuthorizePage();
                // Registered with a menu link, so the authorize page is reachable before any
                // sign-in.
                RegisterFeaturePage(_authorizePage);

                // get settings from the ini files
                _globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));
                // Defaults to 5 minutes when the key is missing; text that is not a number throws
                // into the catch.
                _pollInterval = Convert.ToInt32(_hs.GetINISetting(INI_SECTION_GENERAL, "poll_interval", "5", IniFile));
                LoadSelectedDevicesFromIni();

                Categories = new Categories();

                // Runs last, after settings and selection are loaded; it starts the device read on
                // a background task and returns before that read ends.
                InitClient();
            }
            catch (Exception ex)
            {
                returnString = ex.ToString();
                Logger.LogError(ex.ToString());
            }

            return returnString;
        }

        public void Shutdown()
        {
            try
            {
                // ShutClient runs before Logger.Shut so its errors can still be logged, and HS is
                // cleared last because ShutClient does not use it.
                Logger.LogInfo("Shutting Down plug-in");
                ShutClient();
                Logger.Shut();
                _hs = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// Pages with noMenuLink are still stored for request routing, but no link is added to
        /// HomeSeer's plug-in menu.
        /// </summary>
        private void RegisterFeaturePage(IFeaturePage page, bool noMenuLink = false)
        {
            // A page name already registered is kept as it is, so signing in again after the token
            // was dropped registers nothing twice.
            if (_featurePages.ContainsKey(page.Name))
                return;
            _featurePages.Add(page.Name, page);
            if (!noMenuLink)
            {
                HS.RegisterFeaturePage(PLUGIN_NAME_SHORT, page.Name, page.Title);
            }
        }

        public HomeSeer.Jui.Views.SettingsCollection GetJuiSettingsPages()
        {
            return SettingsPages.GetPages();
        }

        /// <summary>
        /// Save an updated page from the settings menu
        /// </summary>
        /// <param name="pageDelta"></param>
        /// <returns></returns>
        public bool SaveJuiSettingsPage(HomeSeer.Jui.Views.Page pageDelta)
        {
            return SettingsPages.SavePage(pageDelta);
        }

        public PluginStatus GetPluginstatus()
        {
            if (NeedsInitialSetup)
            {
                // Shown to the user while no access token is stored; the link points at the
                // plug-in's authorize page.
                return PluginStatus.Info("Go to the <a href='/Tuya/authorize.html'>\"Authorize\" page</a> for initial setup");
            }
            else
            {
                return PluginStatus.Ok();
            }
        }

        /// <summary>
        /// Handle background polling
        /// </summary>
        void StartPolling()
        {
            if (_pollTimer == null)
            {
                _pollTimer = new Timer();
                _pollTimer.AutoReset = false;
                _pollTimer.Elapsed += OnPollTimerEvent;
            }
            if (_pollInterval > 0)
            {
                _pollTimer.Interval = _pollInterval * 60000;
                _pollTimer.Start();
            }
        }

        /// <summary>
        /// Clearing the field also stops a callback that is still running from restarting the
        /// timer, since its finally block checks for null. The next StartPolling builds a new
        /// timer.
        /// </summary>
        void StopPolling()
        {
            if (_pollTimer != null)
            {
                _pollTimer.Stop();
                _pollTimer = null;
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread. Each tick makes one cloud call for all devices and updates
        /// only the devices that already have a mapping; others are ignored until a mapping is
        /// built.
        /// </summary>
        private void OnPollTimerEvent(object sender, ElapsedEventArgs e)
        {
            try
            {
                // only allow one status update loop at the time
                lock (s_pollLock)
                {
                    var allDevices = _client.GetUserDevices("");
                    foreach (var device in allDevices)
                    {
                        DeviceMapping mapping;
                        if (_deviceMappings.TryGetValue(device.DeviceId, out mapping))
                        {
                            mapping.UpdateDeviceStatus(device);
                        }
                    }
                }
            }
            catch (TuyaException te)
            {
                Logger.LogError(te.Message);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            finally
            {
                // Reschedules only if polling is still on and StopPolling has not cleared the
                // timer; an interval changed meanwhile takes effect here.
                if (_pollInterval > 0 && _pollTimer != null)
                {
                    _pollTimer.Interval = _pollInterval * 60000; // restart the timer for the next update loop
                    _pollTimer.Start();
                }
            }
        }

        /// <summary>
        /// Entry point for pushed updates. An update for an unknown device id is logged as an error
        /// and dropped; exceptions from the mapping are logged, not rethrown.
        /// </summary>
        public void UpdateDeviceStatusFromOpenMessage(OMDeviceUpdate update)
        {
            try
            {
                DeviceMapping mapping;
                if (_deviceMappings.TryGetValue(update.DeviceId, out mapping))
                {
                    mapping.UpdateDeviceStatusFromOpenMessage(update);
                }
                else
                {
                    Logger.LogError("Cannot find device mapping for device id = {0}", update.DeviceId);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// HomeSeer sends control events for features; an event aimed at a root device is ignored.
        /// The feature's "id" extra data, written by CreateHsFeature, selects the mapping, and the
        /// mapping decides what to send. A feature without an "id" yields "", which matches no
        /// mapping.
        /// </summary>
        public void SetControlValue(ControlEvent cc)
        {
            try
            {
                // Can ignore events meant for devices
                if (_hs.IsRefDevice(cc.TargetRef))
                    return;
                var feat = _hs.GetFeatureByRef(cc.TargetRef);
                if (feat == null)
                    return;

                var devId = Utils.GetExtraData(feat, "id");
                var dpCode = Utils.GetExtraData(feat, "code");

                DeviceMapping mapping;
                if (_deviceMappings.TryGetValue(devId, out mapping))
                {
                    mapping.SetControlValue(cc);
                }
                else
                {
                    Logger.LogError("Cannot find device mapping for device ref={0} id={1}", cc.TargetRef, devId);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Returns "" when the device ref is unknown, has no mapping, or the mapping throws.
        /// </summary>
        public string GetJuiDeviceConfigPage(int deviceRef)
        {
            string page = "";
            try
            {
                var dev = _hs.GetDeviceByRef(deviceRef);
                if (dev != null)
                {
                    var devId = Utils.GetExtraData(dev, "id");
                    DeviceMapping mapping;
                    if (_deviceMappings.TryGetValue(devId, out mapping))
                    {
                        page = mapping.GetJuiConfigPage();
                    }
                    else
                    {
                        Logger.LogError("No mapping found for device id={0}", devId);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return page;
        }

        /// <summary>
        /// Find a device object in HomeSeer by its Tuya DeviceId property
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public HsDevice FindDeviceById(string id)
        {
            try
            {
                HsDevice device;
                foreach (var devRef in _hs.GetRefsByInterface(PLUGIN_NAME_SHORT, true))
                {
                    device = _hs.GetDeviceWithFeaturesByRef(devRef);
                    if (Utils.GetExtraData(device, "id") == id)
                    {
                        return device;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Stores the Tuya device id and data point code as named extra data on the feature;
        /// SetControlValue later reads "id" back to route control events. Returns -1 if creation
        /// throws.
        /// </summary>
        public int CreateHsFeature(string featName, string id, string code, int rootRef)
        {
            int newRef = -1;
            try
            {
                PlugExtraData extraData = new PlugExtraData();
                extraData.AddNamed("id", id);
                extraData.AddNamed("code", code);

                var feature = FeatureFactory.CreateFeature(Controller.PLUGIN_NAME_SHORT)
                    .WithName(featName)
                    .OnDevice(rootRef)
                    .WithExtraData(extraData)
                    .WithMiscFlags(EMiscFlag.SetDoesNotChangeLastChange)
                    .PrepareForHs();
                newRef = _hs.CreateFeatureForDevice(feature);
            }
            catch (Exception ex)
            {
                Logger.LogError("while creating feature " + featName + ": " + ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return newRef;
        }


        /// <summary>
        /// Stores only the Tuya device id as extra data, which FindDeviceById and
        /// GetJuiDeviceConfigPage use. Returns -1 on failure, and the initial "No Status" is set
        /// only when CreateDevice succeeds.
        /// </summary>
        public int CreateHsDevice(string name, string id)
        {
            int newRef = -1;
            try
            {
                PlugExtraData extraData = new PlugExtraData();
                extraData.AddNamed("id", id);

                var device = DeviceFactory.CreateDevice(Controller.PLUGIN_NAME_SHORT)
                    .WithName(name)
                    .AsType(EDeviceType.Generic, 0)
                    .WithExtraData(extraData)
                    .PrepareForHs();

                newRef = _hs.CreateDevice(device);

                _hs.UpdatePropertyByRef(newRef, EProperty.Status, "No Status");
            }
            catch (Exception ex)
            {
                Logger.LogError("while creating device " + name + ": " + ex.Message);
                Logger.LogDebug(ex.ToString());
            }

            return newRef;
        }

        public void StartReadingDataAsync(Token accessToken)
        {
            // Not awaited, so the caller continues while devices are read. Exceptions from
            // StartPolling inside the task are not observed here.
            Task.Run(() => { StartReadingData(accessToken); });
        }

        /// <summary>
        /// Read devices and specifications from cloud
        /// </summary>
        /// <param name="accessToken"></param>
        public void StartReadingData(Token accessToken)
        {
            if (accessToken != null)
            {
                _client.AccessToken = accessToken;
                ReadDevices();

                // Passes createDevices false; only ImportSelectedDevices passes true, for the
                // devices the user selected.
                BuildAllDevicesMapping();

                StartPolling();
            }
        }

        public bool InitClient()
        {
            bool success = false;
            try
            {
                var accessTokenJson = _hs.GetINISetting(INI_SECTION_TUYA, AccessTokenId, "", IniFile);
                // The region defaults to Europe. Stored text that names no ERegion member makes
                // Enum.Parse throw, so the catch runs and no client is created.
                _region = (ERegion)Enum.Parse(typeof(ERegion), _hs.GetINISetting(INI_SECTION_TUYA, RegionId, ERegion.Europe.ToString(), IniFile));
                _schema = _hs.GetINISetting(INI_SECTION_TUYA, SchemaId, HSMobileSchema, IniFile);
                // The second delegate turns client debug logging on only when the file or console
                // log level compares at or below Debug.
                _client = new TuyaClient(ClientId, Secret, msg => Logger.LogDebug(msg), () => Logger.FileLogLevel <= ELogType.Debug || Logger.LogLevel <= ELogType.Debug);
                _client.Region = _region;
                // Subscribed before the token is set, so later token changes are saved to the INI
                // file by TokenUpdatedEventHandler.
                _client.TokenUpdated += TokenUpdatedEventHandler;
                Token accessToken = Token.FromJson(accessTokenJson);
                StartReadingDataAsync(accessToken);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }

            return success;
        }

        /// <summary>
        /// Expects InitClient to have created the client. With a null client the first line throws
        /// into the catch, so StopPolling is skipped.
        /// </summary>
        public bool ShutClient()
        {
            bool success = false;
            try
            {
                _client.TokenUpdated -= TokenUpdatedEventHandler;
                StopPolling();
                _client = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }

            return success;
        }

        /// <summary>
        /// Expects the sender to be a TuyaClient. A null token is saved as "" and sets
        /// NeedsInitialSetup to true. A non-empty token sets it to false, which registers the
        /// device pages on the first transition.
        /// </summary>
        private void TokenUpdatedEventHandler(object sender, EventArgs e)
        {
            try
            {
                var client = (TuyaClient)sender;
                var json = client.AccessToken == null ? "" : client.AccessToken.ToJson();
                _hs.SaveINISetting(INI_SECTION_TUYA, AccessTokenId, json, IniFile);
                NeedsInitialSetup = string.IsNullOrEmpty(json);
            }
            catch (Exception ex)
            {

                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        internal string GetAuthorizationUrl()
        {
            var absoluteCallbackUri = Utils.GetHSBaseUrl() + PLUGIN_NAME_SHORT + "/" + _authorizePage.Name;
            // A new random state is made for each call, so each generated sign-in link is
            // different.
            var state = Guid.NewGuid().ToString();
            return _client.GetAuthCodeUrl(absoluteCallbackUri, state, _schema);
        }

        /// <summary>
        /// Reuses an existing mapping, so specifications are fetched once per device id. A failed
        /// fetch only logs a warning and builds the mapping with null specs. The result is false
        /// only when building the mapping or updating its status throws.
        /// </summary>
        private bool BuildDeviceMapping(Device device, bool createDevices)
        {
            bool success = true;
            try
            {
                DeviceMapping mapping;
                if (!_deviceMappings.TryGetValue(device.DeviceId, out mapping))
                {
                    DeviceSpecifications specs = null;
                    try
                    {
                        specs = _client.GetDeviceSpecifications(device.DeviceId);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning("Unable to retrieve specifications for device " + device.Name + ". Device may not work correctly from HomeSeer");
                        Logger.LogDebug(ex.ToString());
                    }

                    mapping = new DeviceMapping(device, specs);
                    _deviceMappings.Add(device.DeviceId, mapping);
                }

                mapping.BuildMapping(createDevices);
                // Seeds status from the device data of the last cloud read, so new mappings show
                // values before the first poll.
                mapping.UpdateDeviceStatus(device);
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }

            return success;
        }

        /// <summary>
        /// read all devices on all mapped devices
        /// </summary>
        /// <returns></returns>
        public bool BuildAllDevicesMapping()
        {
            bool success = true;
            try
            {
                foreach (var device in _devices)
                {
                    success &= BuildDeviceMapping(device, false);
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// Only devices that are both in the last-read list and selected are processed; selected
        /// ids missing from the current list are skipped.
        /// </summary>
        public bool ImportSelectedDevices()
        {
            bool success = true;
            try
            {
                foreach (var device in _devices)
                {
                    if (_selectedDevices.Contains(device.DeviceId))
                    {
                        success &= BuildDeviceMapping(device, true);
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// Read the devices from the cloud
        /// </summary>
        /// <returns></returns>
        public bool ReadDevices()
        {
            bool success = true;
            try
            {
                _devices.Clear();
                _devices = _client.GetUserDevices("");
            }
            catch (TuyaException te)
            {
                success = false;
                Logger.LogError(te.Message);
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }
            return success;
        }

        public bool IsDeviceSelected(string deviceId)
        {
            return _selectedDevices.Contains(deviceId);
        }

        private void SaveSelectedDevicesToIni()
        {
            // Written as one comma-joined value, e.g. ids a1 and b2 become "a1,b2", and
            // LoadSelectedDevicesFromIni splits it back.
            _hs.SaveINISetting(INI_SECTION_DEVICES, SelectedDevicesId, string.Join(",", _selectedDevices), IniFile);
        }

        /// <summary>
        /// Replaces the whole selection. Only ids that match a device from the last ReadDevices are
        /// kept, so unknown ids and form field names such as "action" drop out. The result is saved
        /// to the INI file.
        /// </summary>
        public bool SaveSelectedDevices(string[] ids)
        {
            bool success = true;
            try
            {
                _selectedDevices.Clear();
                foreach (var device in _devices)
                {
                    if (ids.Contains(device.DeviceId))
                    {
                        _selectedDevices.Add(device.DeviceId);
                    }
                }

                SaveSelectedDevicesToIni();
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// An empty value adds nothing. UnionWith merges into the current set, and ids are not
        /// checked against any device list here.
        /// </summary>
        private void LoadSelectedDevicesFromIni()
        {
            var devices = _hs.GetINISetting(INI_SECTION_DEVICES, SelectedDevicesId, "", IniFile);
            if (!String.IsNullOrEmpty(devices))
            {
                _selectedDevices.UnionWith(devices.Split(','));
            }
        }

        public string GetDeviceLocalIp(string deviceId)
        {
            var ip = "";
            DeviceMapping mapping;
            if (_deviceMappings.TryGetValue(deviceId, out mapping))
            {
                // Returns "" when the device has no mapping.
                ip = mapping.LocalIp;
            }
            return ip;
        }

        public void SetDeviceLocalIp(string deviceId, string localIp)
        {
            DeviceMapping mapping;
            if (_deviceMappings.TryGetValue(deviceId, out mapping))
            {
                // Ignored without a mapping, so an IP set before the mappings are built is lost.
                mapping.LocalIp = localIp;
            }
        }

        public string GetHtmlFragment(string page, string fragment)
        {
            string html = "";
            try
            {
                Logger.LogDebug("GetHtmlFragment page={0}, fragment={1}", page, fragment);
                // Routes by the page name from the request. An unknown page returns an error
                // string, and an exception returns "".
                if (_featurePages.ContainsKey(page))
                {
                    html = _featurePages[page].GetHtmlFragment(fragment);
                }
                else
                {
                    html = "error: unknown page " + page;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return html;
        }

        /// <summary>
        /// Same routing as GetHtmlFragment, but an exception returns "error: " plus its message so
        /// the page can show it.
        /// </summary>
        public String PostBackProc(string page, string data, string user, int userRights)
        {
            String retData = "";
            try
            {
                Logger.LogDebug("PostBackProc page={0}, data={1}", page, data);
                if (_featurePages.ContainsKey(page))
                {
                    retData = _featurePages[page].PostBackProc(data, user, userRights);
                }
                else
                {
                    retData = "error: unknown page " + page;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                retData = "error: " + ex.Message;
            }
            return retData;
        }
    }
}
