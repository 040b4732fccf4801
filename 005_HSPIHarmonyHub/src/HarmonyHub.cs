/*
 * Manages one Harmony hub for a HomeSeer plugin. It keeps the hub's name, IP address and access
 * token in the plugin INI section "HUBS", connects a HarmonyClient to the hub, and mirrors the
 * hub's activities, devices and sleep timer as HomeSeer features under one root device. Init
 * connects first, because SyncDevices reads the hub config that InitClient loads, and then starts
 * a 2-second sleep-timer poll. Hub events update feature values or start a 30-second reconnect
 * loop, and ControlFeature turns HomeSeer control values back into hub commands. Every HomeSeer
 * object is tagged with "hub_id" and "type" extra data, which is how SyncDevices finds them again
 * after a restart.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Logging;
using HSPI_HarmonyHub;
using System.Threading.Tasks;
using HarmonyHub;
using HarmonyHub.Entities.Response;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.IO;
using System.Reflection;
using System.Timers;

namespace HSPI_HarmonyHub
{
    #region HubController

    /// <summary>
    /// One instance per hub, all sharing the static controller and HomeSeer handle. It holds the
    /// live client, the last hub config and state digest, and the HomeSeer objects it found or
    /// created for this hub.
    /// </summary>
    public class HubController
    {
        /// <summary>
        /// A new GUID for hubs added by IP address, or the prefix parsed from INI keys for stored
        /// hubs. It prefixes every INI key and is written as the "hub_id" extra data on every
        /// device and feature.
        /// </summary>
        public string Id { get; protected set; }
        /// <summary>
        /// Set true only as the last step of a successful InitClient and set false when the
        /// connection closes. The reconnect loop keeps running until this is true again.
        /// </summary>
        public bool IsConnected { get; protected set; }

        /// <summary>
        /// Maps a hub device id to its HomeSeer feature. SyncDevices fills it, ControlFeature uses
        /// it to reset a select list, and DeleteDevices empties it.
        /// </summary>
        private Dictionary<string, HsFeature> _deviceCollFeat = new Dictionary<string, HsFeature>();

        public const string IMAGES_PLUGIN_DIR = "HarmonyHub/images/";
        public const string IMAGES_HS_DIR = "images/HomeSeer/status/";
        /// <summary>
        /// Static, so these are resolved once when the class is first used and then shared by every
        /// hub instance.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        private static IHsController _hs = _controller.HS;

        private string _name;
        private string _accessToken;
        private string _ipAddress;

        /// <summary>
        /// Null before InitClient and after ShutClient.
        /// </summary>
        private HarmonyClient _client;
        /// <summary>
        /// Replaced by ReadConfig and set to null by ShutClient; the UpdateSCG methods do nothing
        /// while it is null.
        /// </summary>
        private Config _hubConfig;
        /// <summary>
        /// Updated by ReadConfig and by state digest events; the sleep-timer poll reads its
        /// SleepTimerId.
        /// </summary>
        private StateDigest _stateDigest;

        private HsDevice _rootDev;
        private HsFeature _currentActivityFeat;
        private HsFeature _sleepTimerFeat;
        /// <summary>
        /// Holds the running reconnect loop so that a second close event does not start a second
        /// loop while the first is still going.
        /// </summary>
        private Task _reconnectionTask;
        /// <summary>
        /// A one-shot timer that the tick handler re-arms itself, so ticks never overlap.
        /// </summary>
        private Timer _sleepTimerPollTimer;

        /// <summary>
        /// Each hub owns three keys of the form "&lt;id&gt;###field". For id "abc" these are
        /// "abc###name", "abc###accesstoken" and "abc###ipaddress"; CreateExisitngHubControllers
        /// recovers "abc" by cutting each key at "###".
        /// </summary>
        private string NameKey     { get { return Id + "###name"; } }
        private string AccessTokenKey    { get { return Id + "###accesstoken"; } }
        private string IpAddressKey { get { return Id + "###ipaddress"; } }

        // constructors
        private HubController(string id)
        {
            Id = id;
            IsConnected = false;           
        }

        public static HubController CreateFromIpAddress(string ipAddress)
        {
            // The IP is written to the field rather than the property, so nothing reaches the INI
            // until SaveToIni runs, which Init does.
            HubController h = new HubController(Guid.NewGuid().ToString());
            h._ipAddress = ipAddress;
            return h;
        }

        public static List<HubController> CreateExisitngHubControllers()
        {
            var hubs = new List<HubController>();

            // Reads every key in the HUBS section; each key belongs to some hub.
            var allKeys = _hs.GetIniSection("HUBS", _controller.IniFile);
            List<string> idList = new List<string>();

            foreach(string key in allKeys.Keys)
            {
                if (key.Length > 0)
                {
                    // Each hub has up to three keys, so the same id prefix repeats; the list check
                    // keeps one entry per id. Keys "abc###name" and "abc###ipaddress" both yield
                    // "abc" once.
                    int idx = key.IndexOf("###");
                    string tmpId = key.Substring(0, idx);
                    if (!idList.Contains(tmpId))
                        idList.Add(tmpId);
                }
            }

            foreach(string id in idList)
            {
                HubController h = new HubController(id);
                // Only loads the stored values; the caller still has to call Init to connect and
                // sync devices.
                h.ReadFromIni();
                hubs.Add(h);
            }

            return hubs;
        }

        // properties
        public string Name
        {
            get {
                return _name;
            }
            // Writes to the INI only when the value actually changes, so assigning the same name
            // again does no write.
            set {
                if (_name != value)
                {
                    _name = value;
                    _hs.SaveINISetting("HUBS", NameKey, _name, _controller.IniFile);
                }
            }
        }

        public string IpAddress
        {
            get {
                return _ipAddress;
            }
            // Same rule as Name. The access token has no property, so only SaveToIni or
            // DeleteFromIni write it.
            set {
                if(_ipAddress != value)
                {
                    _ipAddress = value;
                    _hs.SaveINISetting("HUBS", IpAddressKey, _ipAddress, _controller.IniFile);
                }
            }              
        }

        private  void ReadFromIni()
        {
            // Missing keys come back as "", and an empty token makes InitClient take the
            // first-time connect path.
            _name = _hs.GetINISetting("HUBS", NameKey, "", _controller.IniFile);
            _ipAddress = _hs.GetINISetting("HUBS", IpAddressKey, "", _controller.IniFile);            
            _accessToken = _hs.GetINISetting("HUBS", AccessTokenKey, "", _controller.IniFile);            
        }

        /// <summary>
        /// Blanks the three keys rather than removing them.
        /// </summary>
        private  void DeleteFromIni()
        {
            _hs.SaveINISetting("HUBS", NameKey, "",  _controller.IniFile);
            _hs.SaveINISetting("HUBS", IpAddressKey, "", _controller.IniFile);
            _hs.SaveINISetting("HUBS", AccessTokenKey, "", _controller.IniFile);
        }

        public void SaveToIni()
        {
            _hs.SaveINISetting("HUBS", NameKey, _name,  _controller.IniFile);
            _hs.SaveINISetting("HUBS", IpAddressKey, _ipAddress, _controller.IniFile);
            _hs.SaveINISetting("HUBS", AccessTokenKey, _accessToken, _controller.IniFile);
        }


        /// <summary>
        /// The order matters. InitClient connects and loads the config, SaveToIni then persists a
        /// token and name that a first-time connect may have just obtained, SyncDevices needs that
        /// config, and the poll starts last. An exception skips all later steps and is logged, not
        /// rethrown.
        /// </summary>
        public void Init()
        {
            try
            {
                InitClient();
                SaveToIni();
                SyncDevices();
                InitSleepTimerPollTimer();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        public void Shut()
        {
            try
            {
                // The poll timer is stopped before the client is disposed.
                ShutSleepTimerPollTimer();
                ShutClient();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        public void Delete()
        {
            // Shut runs first so no event or poll tick writes to features while they are being
            // deleted; the INI entries are cleared last.
            Shut();
            DeleteDevices();
            DeleteFromIni();
        }

        public void ReadConfig()
        {
            Logger.LogInfo("Reading configuration for {0}", _name);
            // Runs the async calls on the thread pool and blocks until they finish. Any exception
            // from the hub propagates to the caller, and _client must already be set.
            _hubConfig = Task.Run(async () => await _client.GetConfigAsync()).GetAwaiter().GetResult();
            _stateDigest = Task.Run(async () => await _client.GetStateDigestAsync()).GetAwaiter().GetResult();
        }


        /// <summary>
        /// With a stored token the client is built directly from IP, token and name. Without one,
        /// the async create runs and its token and name are copied into the fields, but not saved
        /// until the caller runs SaveToIni. Both paths use port 5222. IsConnected becomes true only
        /// if ReadConfig also succeeds.
        /// </summary>
        public void InitClient()
        {
            Logger.LogInfo("Init Client for {0} at {1}", _name, _ipAddress);
            if (!string.IsNullOrEmpty(_accessToken))
            {
                Logger.LogDebug("Reusing token");
                _client = HarmonyClient.Create(_ipAddress, _accessToken, _name, 5222);
            }
            else
            {
                // for first time trigger Link button indicator
                _client = Task.Run(async () => await HarmonyClient.Create(_ipAddress, 5222)).GetAwaiter().GetResult();
                // persist token
                _accessToken = _client.Token;
                // re-read name
                _name = _client.Name;
            }
            // Handlers are attached before ReadConfig, so events arriving during the config read
            // are already handled.
            _client.OnActivityChanged += OnActivityChanged;
            _client.OnConnectionClosed += OnConnectionClosed;
            _client.OnStateDigest += OnStateDigestReceived;
            ReadConfig();
            IsConnected = true;
        }

        /// <summary>
        /// Starts a reconnect loop only if none exists or the previous one has completed. Every 30
        /// seconds the loop disposes the old client and runs InitClient again. Failures are logged
        /// and retried, and the loop ends once InitClient sets IsConnected. It does not re-sync
        /// devices; InitClient only reloads the config.
        /// </summary>
        private void OnConnectionClosed(object sender, EventArgs e)
        {
            try
            {
                Logger.LogInfo("Hub connection closed");
                IsConnected = false;
                if ((_reconnectionTask == null) || (_reconnectionTask.IsCompleted))
                {
                    _reconnectionTask = Task.Run(async () => {
                        while (!IsConnected)
                        {
                            try
                            {
                                Logger.LogInfo("trying to reconnect to {0} in 30 seconds", this.Name);
                                await Task.Delay(TimeSpan.FromSeconds(30));
                                // ShutClient detaches this handler before disposing the client, so
                                // disposing the old client does not start this handler again.
                                ShutClient();
                                InitClient();
                            }
                            catch (Exception ex)
                            {
                                Logger.LogError(ex.Message);
                            }
                        }
                        Logger.LogInfo("Reconnection Task completed");
                    });
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
            }
        }

        private void OnActivityChanged(object sender, string activity)
        {
            try
            {
                Logger.LogDebug("Activity changed to {0}", activity);
                if (_currentActivityFeat != null)
                {
                    // The activity id string becomes the feature value, matching the TargetValue
                    // of the buttons built in UpdateSCGForCurrentactivityFeature; "-1" becomes -1.
                    // A non-numeric id throws, and the exception is logged.
                    double controlValue = Convert.ToDouble(activity);
                    _hs.UpdateFeatureValueByRef(_currentActivityFeat.Ref, controlValue);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
            }            
        }

        /// <summary>
        /// Only clears the sleep-timer feature here. A running timer is shown by the poll, which
        /// reads the digest stored below, so the digest is stored even when no feature exists yet.
        /// </summary>
        private void OnStateDigestReceived(object sender, StateDigest stateDigest)
        {
            try
            {
                Logger.LogDebug("State digest received");
                if(_sleepTimerFeat != null)
                {
                    // could only be change to none
                    if(stateDigest.SleepTimerId == -1)
                    {
                        _hs.UpdateFeatureValueByRef(_sleepTimerFeat.Ref, -1);
                        _hs.UpdateFeatureValueStringByRef(_sleepTimerFeat.Ref, "");
                    }
                }
                _stateDigest = stateDigest;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
            }
        }

        /// <summary>
        /// Safe to call with no client. It clears _hubConfig, so the UpdateSCG methods skip their
        /// work until ReadConfig runs again.
        /// </summary>
        private void ShutClient()
        {
            Logger.LogInfo("Shut Client for {0} at {1}", _name, _ipAddress);
            _hubConfig = null;
            if (_client != null)
            {
                _client.OnActivityChanged -= OnActivityChanged;
                _client.OnConnectionClosed -= OnConnectionClosed;
                _client.Dispose();
                _client = null;
            }
        }

        internal void InitSleepTimerPollTimer()
        {
            _sleepTimerPollTimer = new Timer();
            _sleepTimerPollTimer.AutoReset = false;  // one timer event
            _sleepTimerPollTimer.Elapsed += OnSleepTimerPollTimerEvent;
            // 2000 ms after start, or after the handler re-arms it, not a fixed rate; with
            // AutoReset off, a slow hub call just delays the next tick.
            _sleepTimerPollTimer.Interval = 2000;
            _sleepTimerPollTimer.Start();
        }

        private void ShutSleepTimerPollTimer()
        {
            if (_sleepTimerPollTimer != null)
            {
                _sleepTimerPollTimer.Stop();
                _sleepTimerPollTimer = null;
            }
        }

        /// <summary>
        /// Queries the hub only when the stored digest shows a timer (id not -1), the client is
        /// connected and the feature exists. A positive remaining interval in seconds becomes the
        /// value, and its string form is hh:mm:ss, so 5400 shows "01:30:00". Anything else resets
        /// the feature to -1 and "".
        /// </summary>
        private void OnSleepTimerPollTimerEvent(Object sender, ElapsedEventArgs e)
        {
            try
            {
                if ((_stateDigest != null) && (_stateDigest.SleepTimerId != -1) && (IsConnected))
                {
                    if(_sleepTimerFeat != null)
                    {
                        var si = Task.Run(async () => await _client.GetSleepTimerInterval(_stateDigest.SleepTimerId)).GetAwaiter().GetResult();
                        if(si != null)
                        {
                            if(si.Interval > 0)
                            {
                                _hs.UpdateFeatureValueByRef(_sleepTimerFeat.Ref, si.Interval);
                                TimeSpan ts = TimeSpan.FromSeconds(si.Interval);
                                _hs.UpdateFeatureValueStringByRef(_sleepTimerFeat.Ref, ts.ToString(@"hh\:mm\:ss"));
                            }
                            else
                            {
                                _hs.UpdateFeatureValueByRef(_sleepTimerFeat.Ref, -1);
                                _hs.UpdateFeatureValueStringByRef(_sleepTimerFeat.Ref, "");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            finally
            {          
                // Runs on success and failure alike, so one failed query does not stop polling.
                _sleepTimerPollTimer.Interval = 2000;
                _sleepTimerPollTimer.Start();
            }
        }

        /// <summary>
        /// Dispatches on the feature's "type" extra data. For current_activity the control value is
        /// sent as the activity id string. For sleep_timer it is sent as whole seconds, such as -1
        /// for Cancel or 900 for 15 mins. For device it is decoded into one hub function.
        /// Exceptions from the hub calls are not caught here and reach the caller.
        /// </summary>
        public void ControlFeature(ControlEvent cc)
        {
            if(_client == null)
            {
                Logger.LogError("Not connected to Hub");
                return;
            }

            var f = _hs.GetFeatureByRef(cc.TargetRef);
            if(f == null)
            {
                Logger.LogDebug("Cannot find HS Feature with ref={0}", cc.TargetRef);
                return;
            }

            string type = Utils.GetExtraData(f, "type");
            if(type == "current_activity")
            {
                Task.Run(async () => await _client.StartActivityAsync(cc.ControlValue.ToString())).GetAwaiter().GetResult();
            }
            else if(type == "sleep_timer")
            {
                Task.Run(async () => await _client.SetSleepTimer((int)cc.ControlValue) ).GetAwaiter().GetResult();
            }
            else if(type == "device")
            {
                string deviceId = Utils.GetExtraData(f, "device_id");
                var d = _hubConfig.Devices.Where(dev => dev.Id == deviceId).FirstOrDefault();
                if(d == null)
                {
                    Logger.LogDebug("Cannot find device {0} in Hub config", deviceId);
                    return;
                }
                else
                {
                    if (cc.ControlValue == -1)  // -1 is 'Select Command' -> NOP
                        return;
                    // Decodes the value built in UpdateSCGForDeviceFeature: the control group
                    // index is above bit 8 and the function index is in the low 8 bits. For
                    // example, 513 gives g = 2 and f2 = 1, the second function of the third group.
                    int cg = (int)cc.ControlValue;
                    int g = cg >> 8;
                    int f2 = cg & 0xFF;
                    string command = null;
                    // An index outside the current config leaves command null, which is logged and
                    // ignored below.
                    if(g < d.ControlGroups.Count && f2 < d.ControlGroups[g].Functions.Count)
                    {
                        command = d.ControlGroups[g].Functions[f2].Action;
                    }
                    if(string.IsNullOrEmpty(command))
                    {
                        Logger.LogDebug("Cannot find command {0} for device {1} in Hub config", cc.ControlValue, deviceId);
                        return;
                    }

                    // Sends the function's Action string from the hub config, not its label.
                    Task.Run(async () => await _client.SendKeyPressAsync(command, 200) ).GetAwaiter().GetResult();
                    // reset select command
                    if(_deviceCollFeat[deviceId] != null)
                    {
                        // Setting the value back to -1 returns the list to its "Select Command"
                        // entry.
                        _hs.UpdateFeatureValueByRef(_deviceCollFeat[deviceId].Ref, -1);
                    }
                }
            }
        }

        private void DeleteDevices()
        {
            // Features are deleted before the root device they belong to, and every reference is
            // cleared so a later SyncDevices starts fresh.
            foreach(var fr in _deviceCollFeat.Values)
                _hs.DeleteFeature(fr.Ref);
            _deviceCollFeat.Clear();

            if(_currentActivityFeat != null)
            {
                _hs.DeleteFeature(_currentActivityFeat.Ref);
                _currentActivityFeat = null;
            }

            if(_rootDev != null)
            {
                _hs.DeleteDevice(_rootDev.Ref);
                _rootDev = null;
            }
            if(_sleepTimerFeat != null)
            {
                _hs.DeleteFeature(_sleepTimerFeat.Ref);
                _sleepTimerFeat = null;
            }
        }

        /// <summary>
        /// Rebuilds the tracked objects from what HomeSeer already holds. It scans every ref under
        /// the "HarmonyHub" interface, keeps only those tagged with this hub's id, and sorts them
        /// by "type". It then creates whatever is missing, rebuilds the controls of what exists,
        /// and deletes device features whose id is gone from the hub config. _hubConfig must be
        /// loaded first, since it is read without a null check.
        /// </summary>
        public void SyncDevices()
        {
            Logger.LogInfo("Syncing devices for {0}", _name);

            // query all HS=>Devices=>HarmonyHub
            var allRefs = _hs.GetRefsByInterface("HarmonyHub", false);

            // Clears the references from any earlier sync so stale refs are not reused.
            _rootDev = null;
            _currentActivityFeat = null;
            _sleepTimerFeat = null;
            _deviceCollFeat.Clear();

            foreach (int devRef in allRefs)
            {
                if (_hs.IsRefDevice(devRef))
                {
                    var hsDevice = _hs.GetDeviceByRef(devRef);
                    string hubId = Utils.GetExtraData(hsDevice, "hub_id");
                    if (hubId != this.Id)
                    {
                        continue;
                    }

                    string type = Utils.GetExtraData(hsDevice, "type");
                    if(type == "root")
                    {
                        // A second root device is logged and ignored; for features, a later match
                        // of the same type or device id replaces the earlier one.
                        if (_rootDev != null)
                            Logger.LogError("Found duplicated Root device {0}", devRef);
                        else
                            _rootDev = hsDevice;
                    }
                }
                else
                {
                    var hsFeature = _hs.GetFeatureByRef(devRef);
                    string hubId = Utils.GetExtraData(hsFeature, "hub_id");
                    if (hubId != this.Id)
                    {
                        continue;
                    }

                    string type = Utils.GetExtraData(hsFeature, "type");
                    if (type == "current_activity")
                    {
                        _currentActivityFeat = hsFeature;
                    }
                    else if(type == "sleep_timer")
                    {
                        _sleepTimerFeat = hsFeature;
                    }
                    else if (type == "device")
                    {
                        string deviceId = Utils.GetExtraData(hsFeature, "device_id");
                        _deviceCollFeat[deviceId] = hsFeature;
                    }
                }
            }

            // The root device must exist before any feature is created, because every
            // Create*Feature method attaches to _rootDev.Ref.
            if (_rootDev == null)
            {
                _rootDev = CreateRootDevice();
            }

            if(_currentActivityFeat == null)
            {
                _currentActivityFeat = CreateCurrentActivityFeature();
            }
            else
            {
                // we need to re-create SCG
                UpdateSCGForCurrentactivityFeature(_currentActivityFeat.Ref);
            }
            
            // Remove non-existent devices
            foreach (string id in _deviceCollFeat.Keys.ToList())
            {
                // The loop runs over a ToList copy of the keys because entries are removed inside
                // it; removing while enumerating the dictionary itself would throw.
                if(!_hubConfig.Devices.Any( d => d.Id == id))
                {
                    // remove from HomeSeer
                    _hs.DeleteFeature(_deviceCollFeat[id].Ref);
                    _deviceCollFeat.Remove(id);
                }
            }

            // create or update existing
            foreach(var hd in _hubConfig.Devices)
            {
                // A hub device not seen before gets a new feature; an existing one keeps its ref
                // and only has its command list rebuilt from the current config.
                if (!_deviceCollFeat.ContainsKey(hd.Id))
                    _deviceCollFeat[hd.Id] = CreateDeviceFeature(hd);
                else
                    UpdateSCGForDeviceFeature(_deviceCollFeat[hd.Id].Ref, hd);
            }

            if(_sleepTimerFeat == null)
            {
                _sleepTimerFeat = CreateSleepTimerFeature();
            }
            else
            {
                UpdateSCGForSleepTimerFeature(_sleepTimerFeat.Ref);
            }
        }

        private HsDevice CreateRootDevice()
        {
            var extraData = new PlugExtraData();
            extraData.AddNamed("hub_id", this.Id);
            extraData.AddNamed("type", "root");
            // Every object records the entry assembly version along with hub_id and type.
            extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());

            var nd = DeviceFactory.CreateDevice("HarmonyHub")
                                    .WithName(this.Name)
                                    .AsType(EDeviceType.Generic, 0)
                                    .WithExtraData(extraData)
                                    .PrepareForHs();


            // Returns the device read back by the new ref, so the caller holds HomeSeer's copy
            // rather than the builder.
            int devRef = _hs.CreateDevice(nd);

            return _hs.GetDeviceByRef(devRef);
        }

        /// <summary>
        /// Activities with a numeric id above 0 get their image from the hub's BaseImageUri. It is
        /// saved under the plugin's html status folder and downloaded only if the file is not
        /// already there. Ids of 0 or below use HomeSeer's off.gif. For SuggestedDisplay
        /// "Watch-TV", the source ends in "Act_WatchTV_Setup.png" and the saved path is
        /// "HarmonyHub/images/status/Watch-TV.png".
        /// </summary>
        private string GetActivityImage(Activity activity)
        {
            string imgRelPath = "";
            try
            {
                if (Convert.ToDouble(activity.Id) > 0)
                {
                    // for activities download Act_<name>_Setup.png from the hub as <name>.png
                    string imgSrcUri = activity.BaseImageUri + "Activity/Default/Act_" + activity.SuggestedDisplay.Replace("-", "") + "_Setup.png";
                    imgRelPath = IMAGES_PLUGIN_DIR +"status/" + activity.SuggestedDisplay + ".png";
                    string imgDir = Path.GetFullPath(_hs.GetAppPath() + "/html/" + IMAGES_PLUGIN_DIR + "status/");
                    string imgAbsPath = Path.GetFullPath(_hs.GetAppPath() + "/html/" + imgRelPath);
                    // Rejects a display name whose resolved path leaves the status folder, such as
                    // one containing "../", and returns "" so no image is attached.
                    if (!imgAbsPath.StartsWith(imgDir, StringComparison.OrdinalIgnoreCase))
                    {
                        Logger.LogError("Invalid image name for activity {0}", activity.Id);
                        return "";
                    }
                    if (!File.Exists(imgAbsPath)) 
                    {
                        using (var webClient = new WebClient()) 
                        { 
                            webClient.DownloadFile(imgSrcUri, imgAbsPath); 
                        }
                    }
                }
                else
                {
                    // Use the off image graphics from HomeSeer
                    imgRelPath = IMAGES_HS_DIR + "off.gif";
                }
            }
            catch( Exception ex )
            {
                // A failed download is logged but still returns the relative path set above. A
                // non-numeric id fails at the conversion and returns "".
                Logger.LogError(ex.ToString());
            }
            return imgRelPath;
        }

        /// <summary>
        /// Clears and rebuilds one button and one graphic per activity, both keyed by the numeric
        /// activity id, which matches the value OnActivityChanged writes.
        /// </summary>
        private void UpdateSCGForCurrentactivityFeature(int featRef)
        {
            if(_hubConfig != null)
            {
                // clear SCG
                _hs.ClearStatusControlsByRef(featRef);
                _hs.ClearStatusGraphicsByRef(featRef);


                foreach (var a in _hubConfig.Activities)
                {
                    double activityId = Convert.ToDouble(a.Id);

                    // status control UI
                    StatusControl sc = new StatusControl(EControlType.Button);
                    sc.TargetValue = activityId;
                    sc.Label = a.Label;
                    // use just Label as control, no need to use image
                    _hs.AddStatusControlToFeature(featRef, sc);

                    // status graphics
                    string imgRelPath = GetActivityImage(a);
                    StatusGraphic sg = new StatusGraphic(imgRelPath, activityId, "");
                    _hs.AddStatusGraphicToFeature(featRef, sg);
                }
            }
        }


        /// <summary>
        /// Creates the status-only feature on the root device with default value -1, then fills its
        /// buttons and graphics from the hub config.
        /// </summary>
        private HsFeature CreateCurrentActivityFeature()
        {
            var extraData = new PlugExtraData();
            extraData.AddNamed("hub_id", this.Id);
            extraData.AddNamed("type", "current_activity");
            extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());

            var nd = FeatureFactory.CreateFeature("HarmonyHub")
                                    .WithName("Current Activity")                                    
                                    .OnDevice(_rootDev.Ref)
                                    .WithExtraData(extraData)
                                    .WithMiscFlags(EMiscFlag.StatusOnly)
                                    .WithDefaultValue(-1)
                                    .PrepareForHs();

            int featRef = _hs.CreateFeatureForDevice(nd);

            UpdateSCGForCurrentactivityFeature(featRef);

            return _hs.GetFeatureByRef(featRef);
        }

        /// <summary>
        /// The buttons carry seconds: -1 for Cancel, then 900, 1800, 3600, 5400 and 7200, which
        /// ControlFeature passes straight to SetSleepTimer. The list is fixed, but it is still
        /// skipped while _hubConfig is null.
        /// </summary>
        private void UpdateSCGForSleepTimerFeature(int featRef)
        {
            if(_hubConfig != null)
            {
                // clear SCG
                _hs.ClearStatusControlsByRef(featRef);
                _hs.ClearStatusGraphicsByRef(featRef);

                StatusControl sc = new StatusControl(EControlType.Button);
                sc.TargetValue = -1;
                sc.Label = "Cancel";
                _hs.AddStatusControlToFeature(featRef, sc);
                sc = new StatusControl(EControlType.Button);
                sc.TargetValue = 15 * 60;
                sc.Label = "15 mins";
                _hs.AddStatusControlToFeature(featRef, sc);
                sc = new StatusControl(EControlType.Button);
                sc.TargetValue = 30 * 60;
                sc.Label = "30 mins";
                _hs.AddStatusControlToFeature(featRef, sc);
                sc = new StatusControl(EControlType.Button);
                sc.TargetValue = 60 * 60;
                sc.Label = "60 mins";
                _hs.AddStatusControlToFeature(featRef, sc);
                sc = new StatusControl(EControlType.Button);
                sc.TargetValue = 90 * 60;
                sc.Label = "90 mins";
                _hs.AddStatusControlToFeature(featRef, sc);
                sc = new StatusControl(EControlType.Button);
                sc.TargetValue = 120 * 60;
                sc.Label = "120 mins";
                _hs.AddStatusControlToFeature(featRef, sc);


                string imgRelPath = IMAGES_HS_DIR + "timers.png";
                // -1 shows "Not Set", matching the value the poll and the digest handler write
                // when no timer runs.
                StatusGraphic sg = new StatusGraphic(imgRelPath, -1, "Not Set");
                _hs.AddStatusGraphicToFeature(featRef, sg);
                // A range graphic covering 0 to 7200 seconds, the longest button above, all with
                // the same image.
                sg = new StatusGraphic(imgRelPath, 0, 60*60*2);
                _hs.AddStatusGraphicToFeature(featRef, sg);

            }
        }

        private HsFeature CreateSleepTimerFeature()
        {
            var extraData = new PlugExtraData();
            extraData.AddNamed("hub_id", this.Id);
            extraData.AddNamed("type", "sleep_timer");
            extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());

            var nd = FeatureFactory.CreateFeature("HarmonyHub")
                                    .WithName("Sleep Timer")
                                    .OnDevice(_rootDev.Ref)
                                    .WithExtraData(extraData)
                                    .WithMiscFlags(EMiscFlag.StatusOnly)
                                    .WithDefaultValue(-1)
                                    .PrepareForHs();

            int featRef = _hs.CreateFeatureForDevice(nd);

            UpdateSCGForSleepTimerFeature(featRef);

            return _hs.GetFeatureByRef(featRef);
        }

        /// <summary>
        /// The first entry, -1, means "Select Command" and does nothing when chosen. Each function
        /// of group i at position j gets the value (i &lt;&lt; 8) | j, so group 1, function 3
        /// becomes 259. ControlFeature decodes j from the low 8 bits, so j must stay between 0 and
        /// 255 to decode to the right function.
        /// </summary>
        private void UpdateSCGForDeviceFeature(int featRef, Device hubDevice)
        {
            if(_hubConfig != null)
            {
                // clear SCG
                _hs.ClearStatusControlsByRef(featRef);
                _hs.ClearStatusGraphicsByRef(featRef);

                StatusControl sc = new StatusControl(EControlType.Select);
                sc.TargetValue = -1;
                sc.Label = "Select Command";
                _hs.AddStatusControlToFeature(featRef, sc);

                for (int i = 0; i < hubDevice.ControlGroups.Count; i++)
                {
                    ControlGroup g = hubDevice.ControlGroups[i];
                    for (int j = 0; j < g.Functions.Count; j++)
                    {
                        Function f = g.Functions[j];
                        int h = (i << 8) | j;
                        sc = new StatusControl(EControlType.Select); // doesn't work with EControlType.Popup
                        sc.TargetValue = h;
                        sc.Label = f.Label;
                        _hs.AddStatusControlToFeature(featRef, sc);
                    }
                }
            }
        }

        /// <summary>
        /// The "device_id" extra data links the feature back to its hub device across restarts. The
        /// feature starts with the status text "No Status" and the value -1, which is the "Select
        /// Command" entry.
        /// </summary>
        private HsFeature CreateDeviceFeature(Device hubDevice)
        {
            var extraData = new PlugExtraData();
            extraData.AddNamed("hub_id", this.Id);
            extraData.AddNamed("type", "device");
            extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());
            extraData.AddNamed("device_id", hubDevice.Id);

            var nd = FeatureFactory.CreateFeature("HarmonyHub")
                                    .WithName(hubDevice.Label)
                                    .OnDevice(_rootDev.Ref)
                                    .WithExtraData(extraData)
                                    .WithMiscFlags(EMiscFlag.StatusOnly)
                                    .WithoutMiscFlags(EMiscFlag.StatusOnly_Graphic)
                                    .WithDefaultValue(-1)
                                    .PrepareForHs();

            int featRef = _hs.CreateFeatureForDevice(nd);

            _hs.UpdateFeatureValueStringByRef(featRef, "No Status");

            UpdateSCGForDeviceFeature(featRef, hubDevice);

            return _hs.GetFeatureByRef(featRef);
        }

        /// <summary>
        /// Saves the new name through the Name property and renames only the root device; the
        /// features keep their own names.
        /// </summary>
        public void Rename(string newName)
        {
            Logger.LogInfo("Renaming {0} to {1}", _name, newName);
            this.Name = newName;
            if (_rootDev != null)
            {
                _hs.UpdatePropertyByRef(_rootDev.Ref, EProperty.Name, newName);
            }
        }

        /// <summary>
        /// The order matters: the old client is closed, the new IP is saved through the property,
        /// the new client connects and loads its config, and then settings are saved and devices
        /// synced. Nothing is caught here, and the poll timer keeps running throughout.
        /// </summary>
        public void SwapIpAddress(string newIpAddress)
        {
            Logger.LogInfo("Changing IP Address for {0} from {1} to {2}", _name, _ipAddress, newIpAddress);
            ShutClient();
            this.IpAddress = newIpAddress;
            InitClient();
            SaveToIni();
            SyncDevices();
        }

        /// <summary>
        /// Needs a connected client, since ReadConfig calls it without a null check.
        /// </summary>
        public void Sync()
        {
            ReadConfig();
            SyncDevices();
        }
    }
    #endregion

    /// <summary>
    /// A flat copy of four public values of a HubController; it does not carry the access token,
    /// the client or any HomeSeer objects.
    /// </summary>
    [Serializable]
    public class HubControllerSerializable
    {
        public string Id { get; set; }
        public string IpAddress { get; set; }
        public string Name { get; set; }
        public bool IsConnected { get; set; }

        internal static HubControllerSerializable FromHubController(HubController hub)
        {
            return new HubControllerSerializable { Id = hub.Id, Name = hub.Name, IpAddress = hub.IpAddress, IsConnected = hub.IsConnected };
        }
    }
}
