/*
 * Holds the plug-in's one shared state and links the HomeSeer host to the SmartThings API client.
 * HS and Instance must be set before Init. Init reads the access token and the saved scene and
 * device selections from the plug-in INI file, registers feature pages, and then loads locations,
 * rooms, scenes and devices on a background thread. Page posts reach the registered pages through
 * PostBackProc; those pages call back here to read lists, save selections and create HomeSeer
 * devices tagged with "id" and "type" extra data. Control, config-page and config-change calls
 * read those tags to route to a DeviceMapping or to scene execution.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Web;

using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Logging;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using Newtonsoft.Json;
using HomeSeer.Jui.Views;
using HomeSeer.Jui.Types;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HSPI_SmartThings
{
    internal class Controller
    {
        public const string PLUGIN_NAME_SHORT = "SmartThings";
        public const string PLUGIN_NAME_LONG = "SmartThings";
        /// <summary>
        /// SMARTTHINGS holds the access token and the optional API root, while SCENES and DEVICES
        /// each hold one comma-separated list of selected ids.
        /// </summary>
        public const string INI_SECTION_GENERAL = "GENERAL";
        public const string INI_SECTION_SMARTTHINGS = "SMARTTHINGS";
        public const string INI_SECTION_SCENES = "SCENES";
        public const string INI_SECTION_DEVICES = "DEVICES";

        public const string IMAGES_PLUGIN_DIR = "SmartThings/images/";
        public const string IMAGES_HS_DIR = "images/HomeSeer/status/";

        public const string AccessTokenId = "accesstoken";
        /// <summary>
        /// Both selection keys are "selected"; they stay apart only because they are written under
        /// different sections.
        /// </summary>
        public const string SelectedScenesId = "selected";
        public const string SelectedDevicesId = "selected";

        /// <summary>
        /// Created lazily by GetInstance; the constructor is private, so every caller shares this
        /// one object.
        /// </summary>
        private static Controller s_objSingletonInstance = null;
        private static readonly Object s_objLock = new object();

        public STApi.STCapabilities Capabilities { get; private set; }

        /// <summary>
        /// Double-checked locking: the outer test skips the lock once the instance exists, and the
        /// inner test stops two threads that both saw null from creating two controllers.
        /// </summary>
        public static Controller GetInstance()
        {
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

        private Controller() {}

        #region General data members

        /// <summary>
        /// Host interface, assigned through HS before Init and set back to null by Shutdown.
        /// </summary>
        private HomeSeer.PluginSdk.IHsController _hs = null;
        private string _instance = "";
        /// <summary>
        /// Default INI file name, used while Instance is empty; the Instance setter replaces it.
        /// </summary>
        private string _iniFile = "SmartThings.ini";
        private string _accessToken = null;
        /// <summary>
        /// Read from the host's settings.ini in Init, using the current true value as the default
        /// when the key is missing.
        /// </summary>
        private bool _globalTempScaleF = true;

        /// <summary>
        /// Keyed by page name, the same string the host passes to GetHtmlFragment and PostBackProc.
        /// </summary>
        private Dictionary<string, IFeaturePage> _featurePages = new Dictionary<string, IFeaturePage>();

        /// <summary>
        /// Starts true so that the first assignment of false in the setter registers the manage
        /// page.
        /// </summary>
        private bool _needsInitialSetup = true;

        private STApi.STClient _client = null;
        
        #endregion

        #region Features data members

        /// <summary>
        /// Filled by the Read methods, each of which clears its list first and then appends every
        /// page; rooms need locations to be read first.
        /// </summary>
        private List<STApi.PagedLocation> _locations = new List<STApi.PagedLocation>();
        private List<STApi.Room> _rooms = new List<STApi.Room>();
        private List<STApi.SceneSummary> _scenes = new List<STApi.SceneSummary>();
        private List<STApi.Device> _devices = new List<STApi.Device>();
        /// <summary>
        /// Selected SmartThings ids, loaded from the INI in Init and replaced by SaveSelectedScenes
        /// and SaveSelectedDevices.
        /// </summary>
        private HashSet<string> _selectedScenes = new HashSet<string>();
        private HashSet<string> _selectedDevices = new HashSet<string>();

        /// <summary>
        /// One DeviceMapping per SmartThings device id; entries are only added, so re-reading
        /// devices reuses existing mappings.
        /// </summary>
        private Dictionary<string, DeviceMapping> _deviceMappings = new Dictionary<string, DeviceMapping>();

        #endregion

        #region Accessors and properties

        public JuiSettingsPages SettingsPages { get; protected set; }

        public HomeSeer.PluginSdk.IHsController HS
        {
            set { _hs = value; }
            get { return _hs; }
        }

        public string Instance
        {
            get { return _instance; }
            // An empty instance keeps the current file name; otherwise the name becomes
            // "SmartThings_" plus the instance passed through Utils.RemoveNonAlphanum. Set it
            // before Init, which reads the token from IniFile.
            set
            {
                _instance = value;
                if (_instance != "")
                    _iniFile = "SmartThings_" + Utils.RemoveNonAlphanum(_instance) + ".ini";
            }
        }

        public string IniFile
        {
            get { return _iniFile; }
        }

        public bool NeedsInitialSetup
        {
            get
            {
                return _needsInitialSetup;
            }
            // Only the change from true to false registers the manage page, so a repeated false
            // does not add the same page name twice, which Dictionary.Add would reject with an
            // exception. Setting it back to true does not unregister the page.
            set
            {
                if (!value && _needsInitialSetup)
                {
                    RegisterFeaturePage(new ManageDevicesScenesPage());
                }
                _needsInitialSetup = value;
            }
        }

        public string AccessToken
        {
            get { return _accessToken; }
            // Writes the INI only when the value changes; Init assigns the field directly, so
            // loading the token does not write it back.
            set
            {
                if (_accessToken != value)
                {
                    _accessToken = value;
                    _hs.SaveINISetting(INI_SECTION_SMARTTHINGS, AccessTokenId, _accessToken, IniFile);
                }
            }
        }
        #endregion

        public STApi.STClient Client { get { return _client; } }
        public List<STApi.SceneSummary> Scenes { get { return _scenes; } }
        public List<STApi.Device> Devices { get { return _devices; } }

        /// <summary>
        /// Returns an empty string on success or the exception text on failure. The order matters:
        /// the logger starts first, the settings pages and the authorize page exist before the
        /// token is read, and the client exists before the background thread uses it.
        /// </summary>
        public string Init()
        {
            string iniStatus = "";
            try
            {
                Logger.Init();
                Logger.LogInfo("{0} version {1}", PLUGIN_NAME_SHORT, Assembly.GetEntryAssembly().GetName().Version);

                SettingsPages = new JuiSettingsPages();

                RegisterFeaturePage(new AuthorizePage());

                // A stored value must parse as a boolean, otherwise Convert.ToBoolean throws and
                // Init reports the failure.
                _globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", Convert.ToString(_globalTempScaleF), "settings.ini"));
                _accessToken = _hs.GetINISetting(INI_SECTION_SMARTTHINGS, AccessTokenId, "", IniFile);
                // A missing or empty token leaves setup pending; a stored token turns it to false
                // and so registers the manage page.
                NeedsInitialSetup = string.IsNullOrEmpty(_accessToken);
                LoadSelectedScenesFromIni();
                LoadSelectedDevicesFromIni();

                // The second argument tells the client whether debug output is wanted: true when
                // either the file threshold or the main threshold is at or below the debug level.
                _client = new STApi.STClient(Logger.LogDebug,
                    () => {
                        return (Logger.FileLogLevel <= Logger.LogLevelDebug) || (Logger.LogLevel <= Logger.LogLevelDebug);
                    });
                // An "apiurl" key in the INI file points the client at another API root.
                _client.BaseUrl = _hs.GetINISetting(INI_SECTION_SMARTTHINGS, "apiurl", _client.BaseUrl, IniFile);

                // SmartThings data is read on its own thread so Init returns without waiting for
                // the network; its result is not observed here, so failures show only in the log.
                var threadInitSt = new Thread(() =>
                    {
                        InitSTData();
                    });
                threadInitSt.Start();

                Logger.LogDebug("Initialized");
            }
            catch (Exception ex)
            {
                iniStatus = ex.ToString();
                Logger.LogError(ex.ToString());
            }
            return iniStatus;
        }

        /// <summary>
        /// Calls Shut on each device mapping, then shuts the logger and drops the host reference;
        /// an exception stops the remaining steps and is logged.
        /// </summary>
        public void Shutdown()
        {
            try
            {
                Logger.LogInfo("Shutting Down plug-in");
                foreach (DeviceMapping dm in _deviceMappings.Values)
                {
                    dm.Shut();
                }
                Logger.Shut();
                _hs = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// Registers locally and with the host under the same name; a page whose name is already
        /// present makes Dictionary.Add throw before the host call.
        /// </summary>
        private void RegisterFeaturePage(IFeaturePage page)
        {
            _featurePages.Add(page.Name, page);
            HS.RegisterFeaturePage(Controller.PLUGIN_NAME_SHORT, page.Name, page.Title);
        }

        public SettingsCollection GetJuiSettingsPages()
        {
            return SettingsPages.GetPages();
        }

        public bool SaveJuiSettingsPage(HomeSeer.Jui.Views.Page pageDelta)
        {
            return SettingsPages.SavePage(pageDelta);
        }

        /// <summary>
        /// While setup is pending, the status message links to the authorize page under the
        /// plug-in's short name.
        /// </summary>
        public PluginStatus GetPluginstatus()
        {
            if (NeedsInitialSetup)
            {
                return PluginStatus.Info(string.Format("Go to the <a href='/{0}/{1}'>\"{2}\" page</a> for initial setup", Controller.PLUGIN_NAME_SHORT, "authorize.html", "Authorize"));
            }
            return PluginStatus.Ok();
        }

        /// <summary>
        /// Root devices are ignored because controls sit on features; the feature's "id" and "type"
        /// extra data, written by CreateHsFeature, choose the route.
        /// </summary>
        public void SetControlValue(ControlEvent cc)
        {
            try
            {
                if (_hs.IsRefDevice(cc.TargetRef))
                {
                    return;
                }
                var hsFeature = HS.GetFeatureByRef(cc.TargetRef);
                if (hsFeature == null)
                {
                    return;
                }
                string id = Utils.GetExtraData(hsFeature, "id");
                string type = Utils.GetExtraData(hsFeature, "type");
                if (type == "device")
                {
                    DeviceMapping dm;
                    if (_deviceMappings.TryGetValue(id, out dm))
                    {
                        dm.SetControlValue(cc);
                    }
                    else
                    {
                        Logger.LogError("No mapping found for device {0}", id);
                    }
                }
                else if (type == "scene")
                {
                    // Value 1 matches the TargetValue of the Execute button that
                    // UpdateSceneStatusControl adds; any other value is only logged.
                    if (cc.ControlValue == 1)
                    {
                        ExecuteScene(id);
                    }
                    else
                    {
                        Logger.LogError("Unknown control value {0} for scene device", cc.ControlValue);
                    }
                }
                else
                {
                    Logger.LogError("Ignored command: ref = {0}, control = {1},{2}", cc.TargetRef, cc.ControlString, cc.ControlValue);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and not rethrown, so the host call returns normally.
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Returns page JSON, or an empty string when the device, mapping or scene is missing, when
        /// the type is unknown or when an exception occurs. The tags are read from the root device,
        /// as set by CreateHsDevice.
        /// </summary>
        public string GetJuiDeviceConfigPage(int deviceRef)
        {
            string resp = "";
            try
            {
                var hsDevice = _hs.GetDeviceByRef(deviceRef);
                if (hsDevice != null)
                {
                    string id = Utils.GetExtraData(hsDevice, "id");
                    string type = Utils.GetExtraData(hsDevice, "type");
                    switch (type)
                    {
                        case "device":
                            DeviceMapping dm;
                            if (_deviceMappings.TryGetValue(id, out dm))
                            {
                                resp = dm.GetJuiConfigPage();
                            }
                            else
                            {
                                Logger.LogError("No mapping found for device id={0}", id);
                            }
                            break;
                        case "scene":
                            // Scenes are looked up in the list from the last ReadScenes, so a
                            // scene missing from that list gets no page even if its HomeSeer
                            // device exists.
                            STApi.SceneSummary s = _scenes.Find(scene => scene.SceneId == id);
                            if (s != null)
                            {
                                // Shows the whole scene summary as indented JSON inside a label.
                                string scene_summary = JsonConvert.SerializeObject(s, Formatting.Indented);
                                LabelView lv = new LabelView("definition", "Definition:", scene_summary);
                                resp = (PageFactory.CreateDeviceConfigPage("scene-properties", "Scene Properties")
                                    .WithView(lv).Page.ToJsonString());
                            }
                            else
                            {
                                Logger.LogError("No scene found with id={0}", id);
                            }
                            break;
                        default:
                            Logger.LogError("Cannot get config page for id={0} and type={1}", id, type);
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return resp;
        }

        /// <summary>
        /// Starts as true, so an unknown device, a missing mapping, a type other than device or a
        /// caught exception all return true; only the mapping's own result can make it false.
        /// </summary>
        public bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
        {
            bool success = true;
            try
            {
                var hsDevice = _hs.GetDeviceByRef(deviceRef);
                if (hsDevice != null)
                {
                    string id = Utils.GetExtraData(hsDevice, "id");
                    string type = Utils.GetExtraData(hsDevice, "type");
                    if (type == "device")
                    {
                        DeviceMapping dm;
                        if (_deviceMappings.TryGetValue(id, out dm))
                        {
                            success = dm.OnJuiConfigChange(deviceConfigPage);
                        }
                        else
                        {
                            Logger.LogError("No mapping found for device id={0}", id);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// Walks the HomeSeer devices the host lists for this plug-in and returns the first whose
        /// root extra data matches both id and type; null when nothing matches or on an exception.
        /// Cost grows with the number of plug-in devices.
        /// </summary>
        public HsDevice FindDeviceByIdAndType(string id, string type)
        {
            try
            {
                var device_refs = _hs.GetRefsByInterface(PLUGIN_NAME_SHORT, true);
                foreach (int deviceRef in device_refs)
                {
                    var hsDevice = _hs.GetDeviceWithFeaturesByRef(deviceRef);
                    if (Utils.GetExtraData(hsDevice, "id") == id &&
                        Utils.GetExtraData(hsDevice, "type") == type)
                    {
                        return hsDevice;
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
        /// Tags the feature with id, type, component and capability so later calls can trace it to
        /// its SmartThings source. A blank room or location becomes "Unknown", with room going to
        /// Location and location to Location2. Returns the new ref, or -1 when creation throws.
        /// </summary>
        public int CreateHsFeature(string featName, string id, string type, string component, string capability, string location, string room, int rootRef)
        {
            int iRef = -1;
            try
            {
                PlugExtraData plugExtraData = new PlugExtraData();
                plugExtraData.AddNamed("id", id);
                plugExtraData.AddNamed("type", type);
                plugExtraData.AddNamed("component", component);
                plugExtraData.AddNamed("capability", capability);

                NewFeatureData featureData = FeatureFactory
                    .CreateFeature(Controller.PLUGIN_NAME_SHORT)
                    .WithName(featName)
                    .OnDevice(rootRef)
                    .WithLocation(string.IsNullOrWhiteSpace(room) ? "Unknown" : room)
                    .WithLocation2(string.IsNullOrWhiteSpace(location) ? "Unknown" : location)
                    .WithExtraData(plugExtraData)
                    .WithMiscFlags(EMiscFlag.SetDoesNotChangeLastChange)
                    .PrepareForHs();
                iRef = _hs.CreateFeatureForDevice(featureData);
            }
            catch (Exception ex)
            {
                Logger.LogError("while creating feature " + featName + ": " + ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return iRef;
        }

        /// <summary>
        /// Like CreateHsFeature but for the root device, tagged only with id and type, and then
        /// given the status text "No Status". Returns -1 when creation throws; if only the status
        /// update throws, the ref already assigned is still returned.
        /// </summary>
        public int CreateHsDevice(string name, string id, string type, string location, string room)
        {
            int iRef = -1;
            try
            {
                PlugExtraData plugExtraData = new PlugExtraData();
                plugExtraData.AddNamed("id", id);
                plugExtraData.AddNamed("type", type);

                NewDeviceData deviceData = DeviceFactory
                    .CreateDevice(Controller.PLUGIN_NAME_SHORT)
                    .WithName(name)
                    .WithLocation(string.IsNullOrWhiteSpace(room) ? "Unknown" : room)
                    .WithLocation2(string.IsNullOrWhiteSpace(location) ? "Unknown" : location)
                    .AsType(EDeviceType.Generic, 0)
                    .WithExtraData(plugExtraData)
                    .PrepareForHs();
                iRef = _hs.CreateDevice(deviceData);
                _hs.UpdatePropertyByRef(iRef, EProperty.Status, "No Status");
            }
            catch (Exception ex)
            {
                Logger.LogError("while creating device " + name + ": " + ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return iRef;
        }

        private void UpdateSceneStatusControl(HsDevice dev)
        {
            if (dev != null)
            {
                var feat = dev.Features.FirstOrDefault();
                if (feat != null)
                {
                    var deviceVersion = Utils.GetDeviceVersion(feat.Ref);
                    if (deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly().GetName().Version)
                    {
                        _hs.ClearStatusGraphicsByRef(feat.Ref);
                        _hs.ClearStatusControlsByRef(feat.Ref);
                        StatusControl statCtrl = new StatusControl(EControlType.Button);
                        statCtrl.TargetValue = 1;
                        statCtrl.Label = "Execute";
                        statCtrl.ControlUse = EControlUse.On;
                        _hs.AddStatusControlToFeature(feat.Ref, statCtrl);

                        Utils.SetDeviceVersion(feat.Ref, Assembly.GetEntryAssembly().GetName().Version);
                    }
                }
            }
        }

        /// <summary>
        /// Creates the root device in room "Scene", then one "Scene Control" feature with no
        /// component or capability, and re-reads the device with its features so
        /// UpdateSceneStatusControl can find that feature.
        /// </summary>
        private HsDevice CreateSceneDevice(string name, string id, string location)
        {
            string type = "scene";
            string room = "Scene";
            int deviceRef = CreateHsDevice(name, id, type, location, room);
            Logger.LogDebug("Created HS Device for scene {0}", name);
            CreateHsFeature("Scene Control", id, type, "", "", location, room, deviceRef);
            Logger.LogDebug("Created HS Feature Scene Control for scene {0}", name);
            return _hs.GetDeviceWithFeaturesByRef(deviceRef);
        }

        /// <summary>
        /// Returns false without network calls when no token is set. Locations are read before
        /// rooms because rooms are listed per location, and devices before the mapping build that
        /// walks them. The &amp;= operator does not short-circuit, so every step runs even after an
        /// earlier one fails, and the result is true only if all succeed.
        /// </summary>
        public bool InitSTData()
        {
            bool success = false;
            try
            {
                if (!string.IsNullOrEmpty(_accessToken))
                {
                    success = true;
                    _client.SetAccessToken(_accessToken);
                    Capabilities = new STApi.STCapabilities();
                    success &= ReadLocations();
                    success &= ReadRooms();
                    success &= ReadScenes();
                    success &= ReadDevices();
                    success &= BuildAllDevicesMapping();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return success;
        }


        /// <summary>
        /// Clears the list, then appends the first page and follows each Next link until none is
        /// left. On an error the list keeps the pages read so far and the method returns false;
        /// SmartThings errors log their message, while other errors are logged only at debug level.
        /// </summary>
        private bool ReadLocations()
        {
            bool success = true;

            try
            {
                _locations.Clear();
                STApi.PagedLocations page = _client.ListLocations();
                if (page.Items != null)
                {
                    _locations.AddRange(page.Items);
                }
                while (page._links != null && page._links.Next != null)
                {
                    // GetNextPage receives the link and the first-page call; rooms, scenes and
                    // devices use the same pattern.
                    page = _client.GetNextPage(page._links.Next, _client.ListLocations);
                    if (page.Items != null)
                    {
                        _locations.AddRange(page.Items);
                    }
                }
            }
            catch (STApi.STException ex)
            {
                success = false;
                Logger.LogError(ex.Message);
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogDebug(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// Compares the location id string without regard to case. Returns an empty string when
        /// nothing matches, which CreateHsDevice turns into "Unknown"; a null locationId throws
        /// from ToLower.
        /// </summary>
        public string FindLocationName(string locationId)
        {
            var loc = _locations.Find(l => l.LocationId.GetValueOrDefault().ToString().ToLower() == locationId.ToLower());
            if (loc != null)
            {
                return loc.Name;
            }
            return "";
        }

        private bool ReadRooms()
        {
            bool success = true;

            try
            {
                _rooms.Clear();
                // Rooms are listed once per location from ReadLocations, so an empty location list
                // gives no rooms.
                foreach (var location in _locations)
                {
                    STApi.PagedRooms page = _client.ListRooms(location.LocationId.GetValueOrDefault().ToString());
                    if (page.Items != null)
                    {
                        _rooms.AddRange(page.Items);
                    }
                    while (page._links != null && page._links.Next != null)
                    {
                        page = _client.GetNextPage(page._links.Next, () => _client.ListRooms(location.LocationId.GetValueOrDefault().ToString()));
                        if (page.Items != null)
                        {
                            _rooms.AddRange(page.Items);
                        }
                    }
                }
            }
            catch (STApi.STException ex)
            {
                success = false;
                Logger.LogError(ex.Message);
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogDebug(ex.ToString());
            }
            return success;
        }

        public string FindRoomName(string locationId, string roomId)
        {
            // The location id is compared without regard to case, but roomId is compared as given
            // against the lower-cased room id, so only a roomId already in lower case matches.
            var room = _rooms.Find(r => r.LocationId.GetValueOrDefault().ToString().ToLower() == locationId.ToLower() && r.RoomId.GetValueOrDefault().ToString().ToLower() == roomId);
            if (room != null)
            {
                return room.Name;
            }
            return "";
        }

        /// <summary>
        /// Errors are logged and not rethrown, so a failed execution shows only in the log.
        /// </summary>
        private void ExecuteScene(string scenedId)
        {
            try
            {
                _client.ExecuteScene(scenedId, null);
            }
            catch (STApi.STException ex)
            {
                Logger.LogError(ex.Message);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// Reuses a HomeSeer device already tagged with this scene id, so importing twice creates
        /// no duplicate; in both cases the Execute control is rebuilt when its version is stale.
        /// </summary>
        private void ImportScene(STApi.SceneSummary scene)
        {
            var hsDevice = FindDeviceByIdAndType(scene.SceneId, "scene");
            if (hsDevice == null)
            {
                hsDevice = CreateSceneDevice(scene.SceneName, scene.SceneId, FindLocationName(scene.LocationId));
            }
            UpdateSceneStatusControl(hsDevice);
        }

        /// <summary>
        /// Keeps only posted ids that match a scene from the last ReadScenes. Example: ids
        /// "action", "a" and "x" with scenes a and b select only a. The selection then replaces the
        /// saved one in the INI; an empty scene list clears it.
        /// </summary>
        public bool SaveSelectedScenes(string[] ids)
        {
            bool success = true;
            try
            {
                _selectedScenes.Clear();
                foreach (var scene in _scenes)
                {
                    if (ids.Contains(scene.SceneId))
                    {
                        _selectedScenes.Add(scene.SceneId);
                    }
                }
                SaveSelectedScenesToIni();
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// Walks the read scenes rather than the selection, so a saved id with no matching scene is
        /// skipped. An exception stops the remaining imports and returns false.
        /// </summary>
        public bool ImportSelectedScenes()
        {
            bool success = true;
            try
            {
                foreach (var scene in _scenes)
                {
                    if (_selectedScenes.Contains(scene.SceneId))
                    {
                        ImportScene(scene);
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
        /// Same paging as ReadLocations, except that errors other than STException are logged in
        /// full at error level.
        /// </summary>
        public bool ReadScenes()
        {
            bool success = true;

            try
            {
                _scenes.Clear();
                var page = _client.ListScenes(null);
                if (page.Items != null)
                {
                    _scenes.AddRange(page.Items);
                }
                while (page._links != null && page._links.Next != null)
                {
                    page = _client.GetNextPage(page._links.Next, () => _client.ListScenes(null));
                    if (page.Items != null)
                    {
                        _scenes.AddRange(page.Items);
                    }
                }
            }
            catch (STApi.STException ex)
            {
                success = false;
                Logger.LogError(ex.Message);
            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.ToString());
            }
            return success;
        }

        public bool IsSceneSelected(string scenedId)
        {
            return _selectedScenes.Contains(scenedId);
        }

        /// <summary>
        /// Stores the selection as one comma-joined string; the order follows the HashSet and
        /// carries no meaning.
        /// </summary>
        private void SaveSelectedScenesToIni()
        {
            _hs.SaveINISetting(INI_SECTION_SCENES, SelectedScenesId, string.Join(",", _selectedScenes), IniFile);
        }

        /// <summary>
        /// An empty value is skipped because splitting an empty string gives one empty id. Example:
        /// "a,b" adds a and b. UnionWith adds to whatever is already selected.
        /// </summary>
        private void LoadSelectedScenesFromIni()
        {
            string ini = _hs.GetINISetting(INI_SECTION_SCENES, SelectedScenesId, "", IniFile);
            if (!string.IsNullOrEmpty(ini))
            {
                _selectedScenes.UnionWith(ini.Split(','));
            }
        }

        /// <summary>
        /// Creates a mapping only for a device id not seen before and reuses it otherwise; Init
        /// runs on every call with the createDevices flag passed through.
        /// </summary>
        private void BuildDeviceMapping(STApi.Device device, bool createDevices)
        {
            DeviceMapping dm;
            if (!_deviceMappings.TryGetValue(device.DeviceId, out dm))
            {
                dm = new DeviceMapping(device);
                _deviceMappings.Add(device.DeviceId, dm);
            }
            dm.Init(createDevices);
        }

        /// <summary>
        /// Builds or refreshes a mapping for every read device with createDevices false, while
        /// ImportSelectedDevices passes true for the selected ones. An exception stops the loop and
        /// returns false.
        /// </summary>
        public bool BuildAllDevicesMapping()
        {
            bool success = true;
            try
            {
                foreach (var device in _devices)
                {
                    BuildDeviceMapping(device, false);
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
        /// Same filtering as SaveSelectedScenes: only posted ids that equal a device id from the
        /// last ReadDevices are kept, and the result replaces the saved list.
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
        /// Walks the read devices, so a saved id with no matching device is skipped; selected
        /// devices get their mapping built with createDevices true.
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
                        BuildDeviceMapping(device, true);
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
        /// Same paging as ReadLocations with no filters; clearing the list leaves existing entries
        /// in _deviceMappings.
        /// </summary>
        public bool ReadDevices()
        {
            bool success = true;

            try
            {
                _devices.Clear();
                STApi.PagedDevices page = _client.GetDevices(null, null, null, null);
                if (page.Items != null)
                {
                    _devices.AddRange(page.Items);
                }
                while (page._links != null && page._links.Next != null)
                {
                    page = _client.GetNextPage(page._links.Next, () => _client.GetDevices(null, null, null, null));
                    if (page.Items != null)
                    {
                        _devices.AddRange(page.Items);
                    }
                }
            }
            catch (STApi.STException ex)
            {
                success = false;
                Logger.LogError(ex.Message);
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
            // Same comma-joined format as the scene selection, under the DEVICES section.
            _hs.SaveINISetting(INI_SECTION_DEVICES, SelectedDevicesId, string.Join(",", _selectedDevices), IniFile);
        }

        private void LoadSelectedDevicesFromIni()
        {
            // Empty values are skipped for the same reason as in LoadSelectedScenesFromIni.
            string ini = _hs.GetINISetting(INI_SECTION_DEVICES, SelectedDevicesId, "", IniFile);
            if (!string.IsNullOrEmpty(ini))
            {
                _selectedDevices.UnionWith(ini.Split(','));
            }
        }

        /// <summary>
        /// Routes by page name to the registered page; an unknown page gets an error string, and an
        /// exception gives an empty string.
        /// </summary>
        public string GetHtmlFragment(string page, string fragment)
        {
            string html = "";
            try
            {
                Logger.LogDebug("GetHtmlFragment page={0}, fragment={1}", page, fragment);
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
        /// Same routing as GetHtmlFragment, but an exception is returned as "error: " plus its
        /// message. The manage page is found only after setup has registered it.
        /// </summary>
        public string PostBackProc(string page, string data, string user, int userRights)
        {
            string status = "";
            try
            {
                Logger.LogDebug("PostBackProc page={0}, data={1}", page, data);
                if (_featurePages.ContainsKey(page))
                {
                    status = _featurePages[page].PostBackProc(data, user, userRights);
                }
                else
                {
                    status = "error: unknown page " + page;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                status = "error: " + ex.Message;
            }
            return status;
        }
    }
}
