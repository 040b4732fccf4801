/*
 * Runs a HomeSeer plugin that links Nest devices through Google's Smart Device Management API.
 * HSPI forwards each SDK callback to the single Controller, and HS must be set before Init runs,
 * because Init reads every setting through it. Init loads the INI values and builds the OAuth
 * flow. A background thread then builds the API client from the stored refresh token, loads
 * structures and starts a one-shot poll timer. Each poll lists devices into per-device mappings,
 * and control events are grouped by Nest id and handed to those mappings. A revoked token stops
 * polling, clears the token and deletes the mapped devices.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Flows;
using Google.Apis.Auth.OAuth2.Responses;
using Google.Apis.Http;
using Google.Apis.Json;
using Google.Apis.Logging;
using Google.Apis.Services;
using Google.Apis.SmartDeviceManagement.v1;
using Google.Apis.SmartDeviceManagement.v1.Data;
using Google.Apis.Util.Store;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Events;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Logging;
using HSPI_GoogleNest.DeviceMappings;
using HSPI_GoogleNest.FeaturePages;
using Newtonsoft.Json.Linq;

namespace HSPI_GoogleNest
{
    /// <summary>
    /// Process-wide singleton holding the API client, polling timers, device mappings and settings
    /// that the plugin class and feature pages share.
    /// </summary>
    class Controller
    {
        /// <summary>
        /// Created lazily by GetInstance; the private constructor keeps other code from making a
        /// second instance.
        /// </summary>
        private static Controller s_objSingletonInstance = null;
        /// <summary>
        /// Guards only the creation of the singleton.
        /// </summary>
        private static readonly object s_objLock = new object();
        /// <summary>
        /// Serializes PollDevices so that a timer poll and a ReadDevices call never walk or update
        /// the mappings at the same time.
        /// </summary>
        private static readonly object s_pollLock = new object();

        public static Controller GetInstance()
        {
            // Double lock check to increase performance for multithreading
            if (s_objSingletonInstance == null)
            {
                lock (s_objLock)
                {
                    // Checked again inside the lock because another thread may have created the
                    // instance while this one waited.
                    if (s_objSingletonInstance == null)
                        s_objSingletonInstance = new Controller();
                }
            }
            return s_objSingletonInstance;
        }

        //Plugin Constants
        public const string PLUGIN_ID = "GoogleNest";
        public const string PLUGIN_NAME = "Google Nest";

        //Configuration File Constants
        public const string INI_SECTION_GENERAL = "GENERAL";
        public const string INI_SECTION_GOOGLE_NEST = "GOOGLE_NEST";

        private const string OAUTH2_CLIENT_ID = "YOUR_OAUTH2_CLIENT_ID";
        private const string OAUTH2_CLIENT_SECRET = "YOUR_OAUTH2_CLIENT_SECRET";
        private const string SDM_PROJECT_ID = "YOUR_SDM_PROJECT_ID";

        /// <summary>
        /// Keys for values kept in a HomeSeer device's extra data; nest_id is read back in
        /// ControlDevices to route commands to a mapping.
        /// </summary>
        public const string PED_NEST_ID_KEY = "nest_id";
        public const string PED_TYPE_KEY = "type";
        public const string PED_VERSION_KEY = "version";

        /// <summary>
        /// Compared with each device's Type in UpdateMapping to choose ThermostatMapping over the
        /// generic DeviceMapping.
        /// </summary>
        public const string NEST_DEVICE_TYPE_THERMOSTAT =
            "sdm.devices.types.THERMOSTAT";

        /// <summary>
        /// Trait whose customName GetStructureName returns.
        /// </summary>
        private const string STRUCTURE_INFO_TRAIT =
            "sdm.structures.traits.Info";

        private const string STRUCTURE_ROOMINFO_TRAIT =
            "sdm.structures.traits.RoomInfo";

        /// <summary>
        /// In minutes; PollInterval rejects any value below this except 0, which turns polling off.
        /// </summary>
        public const int MINIMUM_POLLING_INTERVAL = 1;
        /// <summary>
        /// In seconds rather than minutes: RestartPolling multiplies it only by 1000, giving a 4000
        /// ms period.
        /// </summary>
        public const int HIGH_FREQUENCY_POLLING_INTERVAL = 4;

        //Settings Pages
        public JuiSettingsPages SettingsPages { get; protected set; }

        //HsController
        public IHsController HS { get; set; }

        public SmartDeviceManagementService SdmService => _sdmService;

        //Config File
        public bool UseCelsius => !_globalTempScaleF;
        /// <summary>
        /// Builds a new list on each read, so callers can iterate it while _deviceMappings is
        /// cleared, as AuthorizationRevoked does.
        /// </summary>
        public List<DeviceMapping> DeviceMappings => _deviceMappings.Values.ToList();

        public string IniFile => _iniFile;

        public bool NeedsInitialSetup => _needsInitialSetup;

        public int PollInterval
        {
            get {
                return _pollInterval;
            }
            set {
                // Accepts 0 or any value of at least MINIMUM_POLLING_INTERVAL; for example, 3 is
                // saved and applied, while -2 is only logged as a warning.
                if (value >= MINIMUM_POLLING_INTERVAL || value == 0) {
                    _pollInterval = value;
                    HS.SaveINISetting(Controller.INI_SECTION_GENERAL,
                        "poll_interval",
                        _pollInterval.ToString(),
                        IniFile);

                    // The timer exists only after a successful InitClient, so before then the new
                    // value is just saved and is used when polling starts.
                    if (_pollTimer != null)
                    {
                        if (_pollInterval > 0) {
                            RestartPolling();
                        } else {
                            StopPolling();
                        }
                    }
                } else {
                    Logger.LogWarning(string.Format(
                        "Cannot set polling interval to {0} minutes, minimum is {1} minutes",
                        value,
                        MINIMUM_POLLING_INTERVAL));
                }
            }
        }

        public string RefreshToken
        {
            get => _refreshToken;
            set
            {
                _refreshToken = value;
                HS.SaveINISetting(
                    INI_SECTION_GOOGLE_NEST,
                    "refresh_token",
                    _refreshToken,
                    IniFile);
                // An empty or null token puts the plugin back into the state where GetPluginstatus
                // points to the Authorize page.
                _needsInitialSetup = string.IsNullOrEmpty(_refreshToken);
            }
        }

        //Plugin
        private Controller() {
        }

        //File Settings
        private string _iniFile = "GoogleNest.ini";

        //Configuration File
        private bool _globalTempScaleF;

        //Device Data
        private Dictionary<string, AbstractFeaturePage> _featurePages =
            new Dictionary<string, AbstractFeaturePage>();

        //Nest Controller Polling
        private System.Timers.Timer _pollTimer;
        /// <summary>
        /// Minutes between polls in normal mode; 0 means no timed polling.
        /// </summary>
        private int _pollInterval;
        /// <summary>
        /// Set by SetHighFrequencyPolling and cleared by _resetPollIntervalTimer; RestartPolling
        /// reads it to choose the period.
        /// </summary>
        private bool _highFrequencyPollingMode;
        private System.Timers.Timer _resetPollIntervalTimer;

        private bool _needsInitialSetup = true;
        /// <summary>
        /// Keyed by the SDM device resource name, so each Nest device gets one mapping, created on
        /// first sight in UpdateMapping.
        /// </summary>
        private Dictionary<string, DeviceMapping> _deviceMappings =
            new Dictionary<string, DeviceMapping>();
        /// <summary>
        /// Keyed by structure resource name and filled by ReadStructures; a later read overwrites
        /// entries with the same name.
        /// </summary>
        private Dictionary<string, GoogleHomeEnterpriseSdmV1Structure> _structures =
            new Dictionary<string, GoogleHomeEnterpriseSdmV1Structure>();

        //Web content
        private AuthorizePage _authorizePage;

        //Web API Connector
        private string _refreshToken = "";
        /// <summary>
        /// Shared by the credential in InitClient, which refreshes access tokens, and by
        /// GetTokenFromCode, which exchanges the authorization code.
        /// </summary>
        private GoogleAuthorizationCodeFlow _authCodeFlow;
        private SmartDeviceManagementService _sdmService;

        //Logging
        private PluginLogger _googleApiLogger;

        //Plug-in Interface
        public string Init()
        {
            // Stays empty on success; the host gets the exception text when setup fails.
            string sStatus = "";

            try
            {
                Logger.Init();
                Logger.LogInfo("{0} version {1}", PLUGIN_ID, Assembly.GetEntryAssembly().GetName().Version);

                // OR-ing adds TLS 1.1 and 1.2 to whatever protocols are already enabled instead of
                // replacing them.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                SettingsPages = new JuiSettingsPages();
                _authorizePage = new AuthorizePage();

                // Registered before the client exists, so the Authorize page can be used while no
                // refresh token is stored.
                RegisterFeaturePage(_authorizePage);

                //Set up logging
                _googleApiLogger = new PluginLogger(Google.Apis.Logging.LogLevel.All);
                // Sends the Google API library's log output, at every level, through the plugin's
                // logger.
                Google.ApplicationContext.RegisterLogger(_googleApiLogger);

                //Read configuration information
                _globalTempScaleF = Convert.ToBoolean(HS.GetINISetting("Settings", "gGlobalTempScaleF",
                    Convert.ToString(true), "settings.ini"));

                // Read straight into the field, so the setter's range check and save are skipped;
                // a non-numeric value throws and is reported through Init's catch.
                _pollInterval = Convert.ToInt32(
                    HS.GetINISetting(
                        INI_SECTION_GENERAL, 
                        "poll_interval", 
                        "5",
                        IniFile));

                _refreshToken = HS.GetINISetting(
                    INI_SECTION_GOOGLE_NEST,
                    "refresh_token",
                    "",
                    IniFile);

                //Create API client
                string[] scopes = { SmartDeviceManagementService.Scope.SdmService };
                // token_url points the flow at another OAuth token endpoint than Google's.
                _authCodeFlow = new GoogleAuthorizationCodeFlow(new TokenServerInitializer(
                    HS.GetINISetting(INI_SECTION_GOOGLE_NEST, "token_url", GoogleAuthConsts.OidcTokenUrl, IniFile))
                {
                    ClientSecrets = new ClientSecrets
                    {
                        ClientId = OAUTH2_CLIENT_ID,
                        ClientSecret = OAUTH2_CLIENT_SECRET
                    },
                    Scopes = scopes,
                    DataStore = new NullDataStore()
                });
                // Client setup makes network calls, so it runs off the host's Init call; Init
                // returns before the client is ready.
                new Thread(() => {
                    try
                    {
                        if(InitClient())
                        {
                            // Polling starts only when InitClient succeeded. The 10 ms PollInXMs
                            // then overrides the period RestartPolling set, so the first poll runs
                            // at once and its finally block restores the normal period.
                            RestartPolling();
                            PollInXMs(10);
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.LogError(e.Message);
                        Logger.LogDebug(e.ToString());
                    }
                }).Start();

                Logger.LogDebug("Initialized");
            }
            catch (Exception ex)
            {
                sStatus = ex.ToString();
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return sStatus;
        }

        public void Shutdown()
        {
            try
            {
                Logger.LogInfo("Shutting Down plug-in");

                // Polling is stopped before the client is dropped so that a pending tick does not
                // poll after Shutdown.
                StopPolling();
                ShutClient();
                
                _authCodeFlow = null;
                _featurePages.Clear();

                Logger.Shut();
                HS = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        private void
            RegisterFeaturePage(AbstractFeaturePage page)
        {
            // Dictionary.Add throws if two pages share a FileName; the key is the page name that
            // PostBackProc looks up.
            _featurePages.Add(page.FileName, page);
            HS.RegisterFeaturePage(Controller.PLUGIN_ID,
                page.FileName, page.Title);
        }

        // Settings Pages
        public SettingsCollection GetJuiSettingsPages()
        {
            return SettingsPages.GetPages();
        }

        public bool SaveJuiSettingsPage(Page pageDelta)
        {
            return SettingsPages.SavePage(pageDelta);
        }

        // Status

        public PluginStatus GetPluginstatus()
        {
            // Shown while no refresh token is stored, which is set by the RefreshToken setter,
            // InitClient and Init's empty default.
            if (NeedsInitialSetup)
            {
                return PluginStatus.Info(
                    "Go to the <a href='/GoogleNest/authorize.html'>"
                    + "\"Authorize\" page</a> for initial setup");
            }

            return PluginStatus.Ok();
        }

        // Polling

        public bool InitClient()
        {
            bool ret = false;
            try
            {
                // With no stored token the method returns false, so Init's thread never starts
                // polling.
                if (string.IsNullOrEmpty(_refreshToken))
                {
                    _needsInitialSetup = true;
                    Logger.LogWarning(
                        "The Google Nest plugin hasn't been authorized to access"
                            + " your devices, please go to the Authorize page"
                            + " for initial setup.");
                }
                else
                {
                    _needsInitialSetup = false;
                    Logger.LogDebug("Initializing SDM API Client");

                    // The token carries only the refresh token, so the credential must obtain an
                    // access token through _authCodeFlow before its first request.
                    TokenResponse token = new TokenResponse
                    {
                        RefreshToken = _refreshToken
                    };

                    UserCredential credential = new UserCredential(_authCodeFlow, Environment.UserName,
                        token);

                    // A null api_url is passed when the key is absent from the INI file.
                    _sdmService = new SmartDeviceManagementService(
                        new BaseClientService.Initializer
                        {
                            HttpClientInitializer = credential,
                            ApplicationName = "HomeSeer Nest Plugin",
                            // api_url points the client at another SDM API endpoint than Google's.
                            BaseUri = HS.GetINISetting(INI_SECTION_GOOGLE_NEST, "api_url", null, IniFile)
                        }
                    );
                    // The client counts as ready only when structures were listed, so a failed
                    // structure read also keeps polling from starting.
                    ret = ReadStructures();
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
            return ret;
        }

        public bool ShutClient()
        {
            bool ret = false;
            try
            {
                _sdmService = null;
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
            return ret;
        }

        /// <summary>
        /// Creates the one-shot timer on first use and arms it for one period. Normal mode with 5
        /// minutes gives 5 * 60 * 1000 = 300000 ms; high-frequency mode gives 4 * 1000 = 4000 ms.
        /// </summary>
        public void RestartPolling()
        {
            if (_pollTimer == null)
            {
                _pollTimer = new System.Timers.Timer();
                // AutoReset is off, so each tick fires once and OnPollTimerEvent re-arms it; a
                // slow poll delays the next one instead of overlapping it.
                _pollTimer.AutoReset = false;
                _pollTimer.Elapsed += OnPollTimerEvent;
            }

            int pollInterval =
                (_highFrequencyPollingMode
                    ? HIGH_FREQUENCY_POLLING_INTERVAL
                    : _pollInterval * 60) *
                1000;

            // A 0 interval in normal mode gives 0 here, so the timer is left stopped.
            if (pollInterval > 0)
            {
                _pollTimer.Interval = pollInterval;
                _pollTimer.Start();
            }
        }

        /// <summary>
        /// Does nothing until RestartPolling has created the timer; the next tick then re-arms with
        /// the normal period.
        /// </summary>
        public void PollInXMs(int x)
        {
            if (_pollTimer != null)
            {
                _pollTimer.Interval = x;
                _pollTimer.Start();
            }
        }

        public void StopPolling()
        {
            if (_pollTimer != null)
            {
                _pollTimer.Stop();
                _pollTimer = null;
            }
        }

        private void OnPollTimerEvent(Object sender,
            System.Timers.ElapsedEventArgs e)
        {
            try
            {
                PollDevices();
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            finally
            {
                // Re-arms in finally so that a failed poll still schedules the next one.
                RestartPolling();
            }
        }

        /// <summary>
        /// Switches polling to the 4-second period for a while. The change is read only at the next
        /// RestartPolling, so a poll already scheduled keeps its time.
        /// </summary>
        public void SetHighFrequencyPolling(double durationMs)
        {
            Logger.LogDebug("Setting high frequency polling");
            _highFrequencyPollingMode = true;

            if (_resetPollIntervalTimer == null)
            {
                _resetPollIntervalTimer = new System.Timers.Timer();
                _resetPollIntervalTimer.AutoReset = false;
                _resetPollIntervalTimer.Elapsed += (object sender,
                    System.Timers.ElapsedEventArgs e) =>
                {
                    _highFrequencyPollingMode = false;
                };
            }

            // The window never shrinks. A first call with 60000 ms sets it to 60000; a later call
            // with 30000 keeps 60000.
            _resetPollIntervalTimer.Interval = Math.Max(_resetPollIntervalTimer.Interval,
                durationMs);
            _resetPollIntervalTimer.Start();
        }

        public void PollDevices()
        {
            try {
                lock (s_pollLock)
                {
                    GoogleHomeEnterpriseSdmV1ListDevicesResponse response =
                        _sdmService?.Enterprises.Devices.List("enterprises/" + SDM_PROJECT_ID).Execute();

                    if (response?.Devices != null)
                    {
                        foreach (GoogleHomeEnterpriseSdmV1Device device in response.Devices)
                        {
                            if (device != null)
                            {
                                // Mapping is updated before the logging, so a device's HomeSeer
                                // features are refreshed even when only debug output follows.
                                UpdateMapping(device);
                                Logger.LogDebug("Id=" + device.Name);
                                Logger.LogDebug("Type=" + device.Type);

                                if (device.ParentRelations != null)
                                {
                                    Logger.LogDebug("Parent Relations:");
                                    foreach (GoogleHomeEnterpriseSdmV1ParentRelation parentRelation in device.ParentRelations)
                                    {
                                        Logger.LogDebug(parentRelation.DisplayName + " (" + parentRelation.Parent + ")");
                                    }
                                }

                                if (device.Traits != null)
                                {
                                    Logger.LogDebug("Traits:");
                                    foreach (KeyValuePair<string, object> item in device.Traits)
                                    {
                                        Logger.LogDebug($"{item.Key}={item.Value};");
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Google.Apis.Auth.OAuth2.Responses.TokenResponseException e)
            {
                // Only this exact error and description count as revocation and wipe the stored
                // token and devices; other token failures are just logged.
                if ((e.Error?.Error == "invalid_grant") && (e.Error?.ErrorDescription == "Token has been expired or revoked."))
                {
                    AuthorizationRevoked();
                }
                else
                {
                    Logger.LogError(e.Message);
                    Logger.LogTrace(e.ToString());   
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
        }

        //Send Requests to Nest

        public void ReadDevices() {
            this.PollDevices();
        }

        /// <summary>
        /// Returns true whenever the response carries a structure list, including an empty one; an
        /// exception or a missing list gives false.
        /// </summary>
        public bool ReadStructures() {
            bool ret = false;
            try {
                Logger.LogDebug("Reading Structures");

                // Uses _sdmService without a null check, so it must follow the client setup in
                // InitClient.
                var request = _sdmService.Enterprises.Structures.List("enterprises/" + SDM_PROJECT_ID);
                GoogleHomeEnterpriseSdmV1ListStructuresResponse response = request.Execute();

                if (response?.Structures != null)
                {
                    foreach (GoogleHomeEnterpriseSdmV1Structure structure in response.Structures)
                    {
                        if (structure != null)
                        {
                            _structures[structure.Name] = structure;
                            Logger.LogDebug("Id=" + structure.Name);

                            if (structure.Traits != null)
                            {
                                Logger.LogDebug("Traits:");
                                foreach (KeyValuePair<string, object> item in structure.Traits)
                                {
                                    Logger.LogDebug($"{item.Key}={item.Value};");
                                }
                            }
                        }
                    }
                    ret = true;
                }
            }
            catch (Google.Apis.Auth.OAuth2.Responses.TokenResponseException e)
            {
                if ((e.Error?.Error == "invalid_grant") && (e.Error?.ErrorDescription == "Token has been expired or revoked."))
                {
                    AuthorizationRevoked();
                }
                else
                {
                    Logger.LogError(e.Message);
                    Logger.LogTrace(e.ToString());   
                }
            }
            catch (Exception e) {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }
            return ret;
        }

        /// <summary>
        /// Returns an empty string when the structure is unknown, lacks the Info trait or has no
        /// customName.
        /// </summary>
        public string GetStructureName(string structureId)
        {
            string name = string.Empty;

            if (_structures.ContainsKey(structureId) && _structures[structureId].Traits.ContainsKey(STRUCTURE_INFO_TRAIT))
            {
                // Trait values arrive as parsed JSON objects, so the Info trait is cast to JObject
                // to read its fields.
                JObject info = (JObject) _structures[structureId].Traits[STRUCTURE_INFO_TRAIT];

                if (info.ContainsKey("customName"))
                {
                    name = (string)info["customName"];
                }
            }

            return name;
        }

        //Web Page Handler

        public string PostBackProc(string page, string data,
            string user, int userRights)
        {
            try
            {
                Logger.LogDebug("PostBackProc page={0}, data={1}", page, data);
                // Routes the request by page file name to the page registered in
                // RegisterFeaturePage; an unknown name gets a JSON error response.
                if(_featurePages.ContainsKey(page))
                {
                    return _featurePages[page].PostBackProc(
                        data, user, userRights);
                }
                else
                {
                    return HomeSeer.PluginSdk.Features.Responses.JsonError.CreateJson(
                        "Page " + page + " does not exist in plugin Google Nest");
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                return HomeSeer.PluginSdk.Features.Responses.JsonError.CreateJson("Error during POST to " + page + " - " + ex.Message);
            }
        }

        public string GetJuiDeviceConfigPage(int deviceRef)
        {
            string page = "";
            try
            {
                HS.GetDeviceByRef(deviceRef);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return page;
        }

        public string GetAuthorizationUrl()
        {
            // Built the same way in GetTokenFromCode, because the code exchange must send the
            // redirect URI used when the code was issued.
            string redirectUrl = "https://connected.homeseer.com/" + PLUGIN_ID + "/" + _authorizePage.FileName;

            // access_type=offline with prompt=consent asks Google to return a refresh token, which
            // InitClient needs.
            return "https://nestservices.google.com/partnerconnections/" + SDM_PROJECT_ID + "/auth" +
                "?redirect_uri=" + redirectUrl +
                "&access_type=offline" +
                "&prompt=consent" +
                "&client_id=" + OAUTH2_CLIENT_ID +
                "&response_type=code" +
                "&scope=https://www.googleapis.com/auth/sdm.thermostat.service";
        }

        public async Task<TokenResponse> GetTokenFromCode(string code)
        {
            string redirectUrl = "https://connected.homeseer.com/" + PLUGIN_ID + "/" + _authorizePage.FileName;

            // The flow's NullDataStore stores nothing, so the returned token response is the only
            // place the new tokens appear.
            return await _authCodeFlow.ExchangeCodeForTokenAsync(Environment.UserName, code, redirectUrl, CancellationToken.None);
        }

        /// <summary>
        /// deviceId is the SDM device resource name. Only token errors are caught here, so other
        /// failures, such as a rejected command, reach the caller.
        /// </summary>
        public void ExecuteDeviceCommand(string deviceId, string command, Dictionary<string, object> parameters) 
        {
            try
            {
                // With no client the command is dropped and logged instead of sent.
                if (_sdmService != null)
                {
                    Logger.LogDebug("Executing " + " device command " + command + " for device " + deviceId + " with parameters [" + string.Join(",", parameters) + "]");

                    GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandRequest request = new GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandRequest();
                    request.Command = command;
                    request.Params__ = parameters;

                    GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandResponse response = _sdmService.Enterprises.Devices.ExecuteCommand(request, deviceId).Execute();

                    if (response?.Results != null)
                    {
                        Logger.LogDebug("Results:");
                        foreach (KeyValuePair<string, object> item in response.Results)
                        {
                            Logger.LogDebug($"  {item.Key}={item.Value};");
                        }
                    }
                }
                else
                {
                    Logger.LogError("Cannot execute device command " + command + " for device " + deviceId + " because SDM API client is not initialized");
                }
            }
            catch (Google.Apis.Auth.OAuth2.Responses.TokenResponseException e)
            {
                if ((e.Error?.Error == "invalid_grant") && (e.Error?.ErrorDescription == "Token has been expired or revoked."))
                {
                    AuthorizationRevoked();
                }
                else
                {
                    Logger.LogError(e.Message);
                    Logger.LogTrace(e.ToString());
                }
            }
        }

        public void ControlDevices(List<ControlEvent> controlEvents)
        {
            try
            {
                // Groups events by Nest id so that each mapping receives all of its events in one
                // ControlDevices call. Two events for features of the same thermostat, for
                // example, reach that mapping together.
                Dictionary<string, List<ControlEvent>> controlEventsByDevice = new Dictionary<string, List<ControlEvent>>();

                foreach (ControlEvent e in controlEvents)
                {
                    string deviceId = Utils.GetExtraData(e.TargetRef, Controller.PED_NEST_ID_KEY);

                    if(!controlEventsByDevice.ContainsKey(deviceId))
                    {
                        controlEventsByDevice[deviceId] = new List<ControlEvent>();
                    }
                    controlEventsByDevice[deviceId].Add(e);
                }

                foreach (KeyValuePair<string, List<ControlEvent>> device in controlEventsByDevice)
                {
                    // A Nest id with no mapping, such as one for a device not seen since the last
                    // revocation, is logged and its events skipped.
                    if(_deviceMappings.ContainsKey(device.Key))
                    {
                        _deviceMappings[device.Key].ControlDevices(device.Value);
                    }
                    else
                    {
                        Logger.LogError("Cannot find device mapping for Id=" + device.Key + " in feature");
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
        /// Creates a mapping the first time a device name appears, then refreshes feature values
        /// from the device on every poll.
        /// </summary>
        private void UpdateMapping(GoogleHomeEnterpriseSdmV1Device device)
        {
            try
            {
                if(device != null)
                {
                    DeviceMapping mapping;

                    if (_deviceMappings.ContainsKey(device.Name))
                    {
                        mapping = _deviceMappings[device.Name];
                    }
                    else
                    {
                        if (device.Type == NEST_DEVICE_TYPE_THERMOSTAT)
                        {
                            mapping = new ThermostatMapping(device);
                        }
                        else
                        {
                            mapping = new DeviceMapping(device);
                        }

                        // The HomeSeer device is built before the mapping is stored. If this
                        // throws, nothing is added and the next poll tries again.
                        mapping.CreateUpdateHsDevice(false);

                        _deviceMappings.Add(device.Name, mapping);
                    }

                    mapping.UpdateFeatureValues(device);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }

        /// <summary>
        /// Stops polling and drops the client first, so no request runs with the cleared token
        /// while devices are deleted.
        /// </summary>
        public void AuthorizationRevoked()
        {
            try
            {
                Logger.LogInfo("Authorization has been revoked");
                StopPolling();
                ShutClient();

                Logger.LogInfo("Deleting refresh token");
                // Goes through the setter, so the empty token is saved to the INI file and
                // NeedsInitialSetup turns true.
                RefreshToken = "";

                foreach(DeviceMapping device in DeviceMappings)
                {
                    device.DeleteDevices();
                }

                _deviceMappings.Clear();
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }
    }

    /// <summary>
    /// Plugin entry point for the HomeSeer SDK; every override forwards to the shared Controller.
    /// </summary>
    public class HSPI : AbstractPlugin
    {
        /// <summary>
        /// The SDK reads plugin settings from the same INI file the Controller uses.
        /// </summary>
        protected override string SettingsFileName => Controller.IniFile;

        //Refer to HsController object
        private Controller Controller { get; set; }

        //Plugin true/false settings
        public override bool HasSettings => true;
        public override bool SupportsConfigDevice => false;

        //Plugin IDs
        public override string Id { get; } = Controller.PLUGIN_ID;
        public override string Name { get; } = Controller.PLUGIN_NAME;

        /// <summary>
        /// Fetches the singleton, so every HSPI instance works on the same Controller state.
        /// </summary>
        public HSPI() {
            Controller = Controller.GetInstance();
        }

        //Region: Plugin Starting Point Calls

        protected override void
            Initialize()
        {
            // Must come before Init, which reads its settings and registers pages through HS.
            Controller.HS = HomeSeerSystem;
            Controller.Init();
        }

        protected override void
            OnShutdown()
        {
            Controller.Shutdown();
        }

        // Settings

        protected override void OnSettingsLoad()
        {
            Settings = Controller.GetJuiSettingsPages();
        }

        protected override void OnSettingPageSave(
            Page pageDelta)
        {
            Controller.SaveJuiSettingsPage(pageDelta);
        }

        protected override bool OnSettingChange(
            string pageId,
            AbstractView currentView,
            AbstractView changedView)
        {
            // Accepts every setting change as is.
            return true;
        }

        public override string GetJuiDeviceConfigPage(int deviceRef)
        {
            return Controller.GetJuiDeviceConfigPage(deviceRef);
        }

        // Status

        protected override void BeforeReturnStatus()
        {
            Status = Controller.GetPluginstatus();
        }

        // HS Callbacks
        public override void SetIOMulti(
            List<ControlEvent> controlEvents)
        {
            // Hands each batch to the Controller, which groups the events by Nest device.
            Controller.ControlDevices(controlEvents);
        }

        public override string PostBackProc(
            string page, string data, string user, int userRights)
        {
            return Controller.PostBackProc(page, data, user, userRights);
        }

        public bool IsAuthorized()
        {
            // True once a refresh token is stored and the Controller no longer needs initial
            // setup.
            return !Controller.NeedsInitialSetup;
        }

        public string GetAuthorizationUrl()
        {
            return Controller.GetAuthorizationUrl();
        }
    }
}
