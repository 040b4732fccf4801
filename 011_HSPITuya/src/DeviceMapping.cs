/*
 * Maps one Tuya device onto a HomeSeer root device that has one feature per supported data point
 * plus a "State" feature for online status, and passes values in both directions. The constructor
 * builds a function table from the device's specifications or, if those are empty, from its
 * category. BuildMapping then finds or creates features, attaches controls and graphics to them,
 * and records a BaseFunctionMapping for each feature ref and each code. Incoming status from
 * UpdateDeviceStatus, open messages or Poll goes through UpdateOneStatus, which caches the latest
 * value per code and writes the mapping's value updates to features. SetControlValue turns a
 * HomeSeer control event into commands, tries local control and then the cloud, and feeds
 * successful commands back in as status; none of this routes anything until BuildMapping has
 * filled the mapping tables.
 */
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using TuyaApi;

namespace HSPI_Tuya
{
    /// <summary>
    /// Holds the state for a single Tuya device; the HomeSeer lookups below are rebuilt on each
    /// BuildMapping call, while the function table is built once in the constructor.
    /// </summary>
    class DeviceMapping
    {
        /// <summary>
        /// Subtracted from a band's upper bound so that adjacent status-graphic ranges do not share
        /// a boundary value.
        /// </summary>
        private const double EPSILON = 0.001;
        /// <summary>
        /// Prefix for graphic paths that are formatted from a number, such as the dim and battery
        /// images.
        /// </summary>
        private const string ImagesStatusDir = "images/HomeSeer/status/";

        private Controller _controller = Controller.GetInstance();
        private Device _tuyaDevice;
        private HsDevice _rootDev = null;
        private LocalControl _localControl;

        /// <summary>
        /// Stored in a feature's "code" extra data to mark the online/offline feature, which lets
        /// BuildMapping tell it apart from data point features when it finds them again.
        /// </summary>
        private const string StateCode = "__state__";

        /// <summary>
        /// Ref of the State feature; 0 means none is known, and UpdateDeviceStatus then skips
        /// writing the online value.
        /// </summary>
        int _stateFeatureRef = 0;
        /// <summary>
        /// Function code to HomeSeer feature ref, filled from existing features and from newly
        /// created ones; UpdateOneStatus uses it to decide which value updates can be written.
        /// </summary>
        Dictionary<string,int> _hsFeatures = new Dictionary<string, int>();
        /// <summary>
        /// Indexed by feature ref so that a control event's TargetRef leads straight to the mapping
        /// that builds its commands.
        /// </summary>
        Dictionary<int, BaseFunctionMapping> _functionMappingsByFeature = new Dictionary<int, BaseFunctionMapping>();
        /// <summary>
        /// Holds the same mapping objects as the by-feature index, keyed by code for routing
        /// incoming status.
        /// </summary>
        Dictionary<string, BaseFunctionMapping> _functionMappingsByCode = new Dictionary<string, BaseFunctionMapping>();

        private DeviceSpecifications _specifications;
        private Dictionary<string, DeviceFunction> _functions;
        /// <summary>
        /// Last status seen per lower-cased code, passed to the mappings so they can combine a new
        /// value with the current values of other codes.
        /// </summary>
        private Dictionary<string, DeviceStatus> _latestStatus;

        public DeviceMapping(Device device, DeviceSpecifications specifications)
        {
            _tuyaDevice = device;
            _specifications = specifications;
            _rootDev = null;
            _stateFeatureRef = 0;
            _hsFeatures.Clear();
            _functionMappingsByFeature.Clear();
            _functionMappingsByCode.Clear();
            _latestStatus = new Dictionary<string, DeviceStatus>();

            // Created for every device; SetControlValue decides through its Enabled flag whether
            // it is tried before the cloud.
            _localControl = new LocalControl(_tuyaDevice);

            // Must come after _specifications is assigned, because the function table is built
            // from it.
            CreateFunctionsDict();
        }

        /// <summary>
        /// Builds _functions. Specifications are used when they have at least one function or
        /// status entry; otherwise the category's functions are copied unchanged. Example:
        /// specifications with Functions [switch_led] and Status [switch_led, bright_value] give
        /// switch_led as controllable and bright_value as StatusOnly, because a status code that is
        /// already a function is skipped.
        /// </summary>
        private void CreateFunctionsDict()
        {
            _functions = new Dictionary<string, DeviceFunction>();

            // try to get functions from specifications first
            _controller.Categories.Items.TryGetValue(_tuyaDevice.GetRealCategory(), out var cat);

            // Taken when the specifications are null or both of their lists are null or empty.
            if (_specifications == null || ((_specifications.Functions?.Count ?? 0) == 0 &&
                (_specifications.Status?.Count ?? 0) == 0))
            {
                // if not, try to get functions from category
                if (cat?.Functions != null)
                {
                    foreach (var f in cat.Functions)
                    {
                        // The first definition of a code wins; later duplicates are only logged.
                        if (!_functions.ContainsKey(f.Code))
                        {
                            _functions.Add(f.Code, f);
                        }
                        else
                        {
                            Logger.LogWarning("Duplicated function code " + f.Code + " found in category " +
                                cat.Category + " for device " + _tuyaDevice.Name);
                        }
                    }
                }
            }
            else
            { 
                // find functions defs in category for names and build new functions from specifications
                if (_specifications.Functions != null)
                {
                    foreach (var f in _specifications.Functions)
                    {
                        var newFunc = new DeviceFunction();
                        // Specification codes are lower-cased so they match the lower-cased
                        // lookups in BuildMappingForStatus and UpdateOneStatus.
                        newFunc.Code = f.Code.ToLower();
                        newFunc.Type = f.Type;
                        newFunc.Values = f.Values;
                        newFunc.StatusOnly = false;
                        // Display name comes from the category function with the same code,
                        // falling back to the code itself.
                        newFunc.Name = cat?.GetFunction(newFunc.Code)?.Name ?? newFunc.Code;

                        if (!_functions.ContainsKey(newFunc.Code))
                        {
                            _functions.Add(newFunc.Code, newFunc);
                        }
                        else
                        {
                            Logger.LogWarning("Duplicated function code " + newFunc.Code +
                                " found in specifications of device " + _tuyaDevice.Name);
                        }
                    }
                }

                // Status entries add read-only functions for codes that the function list does not
                // already define.
                if (_specifications.Status != null)
                {
                    foreach (var f in _specifications.Status)
                    {
                        if (!_functions.ContainsKey(f.Code))
                        {
                            var newFunc = new DeviceFunction();
                            newFunc.Code = f.Code.ToLower();
                            newFunc.Type = f.Type;
                            newFunc.Values = f.Values;
                            newFunc.StatusOnly = true;
                            newFunc.Name = cat?.GetFunction(newFunc.Code)?.Name ?? newFunc.Code;

                            if (!_functions.ContainsKey(newFunc.Code))
                            {
                                _functions.Add(newFunc.Code, newFunc);
                            }
                            else
                            {
                                Logger.LogWarning("Duplicated function code " + newFunc.Code +
                                    " found in specifications of device " + _tuyaDevice.Name);
                            }
                        }
                    }
                }
            }

            // An empty table leaves every status unmapped in BuildMappingForStatus, so this
            // warning is the only sign of it.
            if (_functions.Count == 0)
            {
                Logger.LogWarning("Could not find specifications or category functions for device " + _tuyaDevice.Name);
            }
        }

        /// <summary>
        /// Passes straight through to the local control object's IP.
        /// </summary>
        public string LocalIp { get => _localControl.IP; set => _localControl.IP = value; }

        /// <summary>
        /// Rebuilds the HomeSeer side. With createDevices false it only binds features that already
        /// exist; with true it creates the root device, the State feature and any missing features,
        /// and always redraws their controls and graphics. Features are made only for codes in the
        /// device's current Status list, so a function absent from it gets no feature.
        /// </summary>
        public void BuildMapping(bool createDevices)
        {
            // All lookups are reset so a repeated call does not keep refs or mappings from an
            // earlier build.
            _rootDev = null;
            _stateFeatureRef = 0;
            _hsFeatures.Clear();
            _functionMappingsByFeature.Clear();
            _functionMappingsByCode.Clear();

            // Features are found through the root device that is registered under the Tuya device
            // id.
            _rootDev = _controller.FindDeviceById(_tuyaDevice.DeviceId);
            if (_rootDev != null)
            {
                foreach (var feature in _rootDev.Features)
                {
                    string code = Utils.GetExtraData(feature, "code");
                    if (code == StateCode)
                    {
                        _stateFeatureRef = feature.Ref;
                    }
                    else
                    {
                        // Add throws if two features carry the same code, which ends BuildMapping
                        // early.
                        _hsFeatures.Add(code, feature.Ref);
                    }
                }
            }

            if (createDevices)
            {
                if (_rootDev == null)
                {
                    _rootDev = CreateRootDevice();
                }
                // Stamps the root with the running plugin's version, the same stamp the feature
                // update methods compare against.
                Utils.SetDeviceVersion(_rootDev.Ref, Assembly.GetEntryAssembly().GetName().Version);

                if (_stateFeatureRef == 0)
                {
                    _stateFeatureRef = CreateStateFeature();
                }
            }

            // Runs even when createDevices is false, so an existing State feature whose stamp is
            // missing or older gets its graphics redrawn.
            UpdateStateFeatureStatusControlsGraphics(createDevices, _stateFeatureRef);

            foreach (var status in _tuyaDevice.Status)
            {
                BuildMappingForStatus(createDevices, status);
            }
        }

        /// <summary>
        /// True for boolean, enum and integer types, and for json only with the colour_data codes;
        /// any code starting with "countdown" is excluded whatever its type. Example: countdown_1
        /// of type Integer gives false. The type comparison ignores case but the code comparisons
        /// do not.
        /// </summary>
        private bool IsFunctionSupported(DeviceFunction function)
        {
            return !function.Code.StartsWith("countdown") &&
                (function.Type.ToLower() == "boolean" ||
                function.Type.ToLower() == "enum" ||
                function.Type.ToLower() == "integer" ||
                (function.Type.ToLower() == "json" &&
                (function.Code == "colour_data" || function.Code == "colour_data_v2")));
        }

        /// <summary>
        /// Handles one status code: finds its function, skips unknown or unsupported ones, then
        /// binds or creates the feature and its mapping. Exceptions are logged by message only, so
        /// one bad data point does not stop the loop in BuildMapping.
        /// </summary>
        public void BuildMappingForStatus(bool createDevices, DeviceStatus status)
        {
            try
            {
                _functions.TryGetValue(status.Code.ToLower(), out var found);
                if (found != null && IsFunctionSupported(found))
                {
                    int featRef = 0;
                    string code = status.Code.ToLower();

                    // featRef stays 0 when no feature exists; with createDevices false the code is
                    // then left unmapped.
                    _hsFeatures.TryGetValue(code, out featRef);
                    if (createDevices && featRef == 0)
                    {
                        featRef = CreateFeatureForFunction(found);
                        // Recorded so that UpdateOneStatus can write this code's values to the new
                        // feature.
                        _hsFeatures.Add(code, featRef);
                    }

                    if (featRef != 0)
                    {
                        UpdateFeatureStatusControlsGraphicsForFunction(createDevices, featRef, found);
                        // Mappings are made only for features that exist, so a control event for
                        // any other ref ends in the "No command mapping" log.
                        CreateFunctionMapping(featRef, found);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
            }
        }

        /// <summary>
        /// Creates a child feature of the root device tagged with the function code; _rootDev must
        /// be set, which BuildMapping ensures whenever createDevices is true.
        /// </summary>
        private int CreateFeatureForFunction(DeviceFunction function)
        {
            string name = function.Name;

            int featRef = _controller.CreateHsFeature(name, _tuyaDevice.DeviceId, function.Code, _rootDev.Ref);
            Logger.LogDebug("Created HS Feature {0}", name);

            return featRef;
        }

        /// <summary>
        /// Adds controls and graphics according to the function type; StatusOnly functions get
        /// graphics but no controls, except for the colour picker below.
        /// </summary>
        private void CreateControlStatusPairsForFunction(int featRef, DeviceFunction function)
        {
            if (function != null)
            {
                switch (function.Type.ToLower())
                {
                    case "boolean":
                        {
                            if (!function.StatusOnly)
                            {
                                // Boolean values map to 0 for Off and 1 for On, the same numbers
                                // the graphics below use.
                                StatusControl sc = new StatusControl(EControlType.Button);
                                sc.Label = "Off";
                                sc.TargetValue = 0.0;
                                sc.ControlUse = EControlUse.Off;
                                _controller.HS.AddStatusControlToFeature(featRef, sc);

                                sc = new StatusControl(EControlType.Button);
                                sc.Label = "On";
                                sc.TargetValue = 1.0;
                                sc.ControlUse = EControlUse.On;
                                _controller.HS.AddStatusControlToFeature(featRef, sc);
                            }

                            StatusGraphic sg = new StatusGraphic(GetGraphicForSingleValue(_tuyaDevice.GetRealCategory(),
                                function.Code, "Off"), 0.0, "Off");
                            _controller.HS.AddStatusGraphicToFeature(featRef, sg);

                            sg = new StatusGraphic(GetGraphicForSingleValue(_tuyaDevice.GetRealCategory(),
                                function.Code, "On"), 1.0, "On");
                            _controller.HS.AddStatusGraphicToFeature(featRef, sg);
                        }
                        break;
                    case "enum":
                        {
                            // Each entry of the Range list becomes feature value i. Example:
                            // ["white","colour","scene"] for work_mode gives buttons 0 White, 1
                            // Colour, 2 Scene with the white, custom-color and scene images.
                            var en = JsonConvert.DeserializeObject<EnumType>(function.Values);
                            if (en != null && en.Range != null)
                            {
                                for (int i = 0; i < en.Range.Count; i++)
                                {
                                    // An empty range entry makes First throw;
                                    // BuildMappingForStatus catches it and logs the message.
                                    string stratusLabel = MakeFirstLetterUpperCase(en.Range[i]);

                                    if (!function.StatusOnly)
                                    {
                                        StatusControl sc = new StatusControl(EControlType.Button);
                                        sc.Label = stratusLabel;
                                        sc.TargetValue = i;
                                        _controller.HS.AddStatusControlToFeature(featRef, sc);
                                    }

                                    // Enum graphics have an empty label, so the control button
                                    // labels carry the names.
                                    StatusGraphic sg = new StatusGraphic(
                                        GetGraphicForSingleValue(_tuyaDevice.GetRealCategory(),
                                            function.Code, en.Range[i]), i, "");
                                    _controller.HS.AddStatusGraphicToFeature(featRef, sg);
                                }
                            }
                        }
                        break;
                    case "integer":
                        {
                            var v = JsonConvert.DeserializeObject<IntegerType>(function.Values);
                            if (v != null)
                            {
                                ValueRange range;

                                // Brightness codes get a fixed 1 to 100 percent range instead of
                                // the Min and Max from the specification.
                                if (function.Code.Contains("bright_value"))
                                {
                                    range = new ValueRange(1, 100);
                                    range.DecimalPlaces = 0;
                                    range.Suffix = "%";
                                }
                                else
                                {
                                    // Scale shifts the decimal point: Min 0, Max 1000, Scale 1
                                    // gives coeff 10, a range of 0.0 to 100.0 with one decimal
                                    // place, and a unit "V" becomes the suffix " V".
                                    var coeff = Math.Pow(10, v.Scale);
                                    range = new ValueRange(v.Min / coeff, v.Max / coeff);
                                    range.DecimalPlaces = v.Scale;
                                    range.Suffix = string.IsNullOrEmpty(v.Unit) ? "" : " " + v.Unit;
                                }

                                if (!function.StatusOnly)
                                {
                                    // The slider covers the same range as the graphics; only
                                    // brightness codes are marked as Dim.
                                    StatusControl sc = new StatusControl(EControlType.ValueRangeSlider);
                                    sc.IsRange = true;
                                    sc.TargetRange = range;
                                    if (function.Code.Contains("bright_value"))
                                    {
                                        sc.ControlUse = EControlUse.Dim;
                                    }
                                    _controller.HS.AddStatusControlToFeature(featRef, sc);
                                }

                                if (function.Code.Contains("bright_value"))
                                {
                                    // it's 1-100
                                    for (int i = 0; i < 10; i++)
                                    {
                                        // Ten bands over 1 to 100, each 9.9 wide: i = 0 covers 1
                                        // to 10.899 with dim-00.gif, and i = 9 covers 90.1 to 100
                                        // with dim-90.gif, its upper bound taken as Max so the top
                                        // value is included.
                                        var lower = range.Min + i * (range.Max - range.Min) / 10;
                                        var upper = i == 9 ? range.Max : range.Min + (i + 1) * (range.Max - range.Min) / 10 - EPSILON;

                                        StatusGraphic sg = new StatusGraphic(
                                            string.Format("{0}dim-{1}0.gif", ImagesStatusDir, i), lower, upper);
                                        sg.TargetRange.DecimalPlaces = 0;
                                        sg.TargetRange.Suffix = "%";

                                        _controller.HS.AddStatusGraphicToFeature(featRef, sg);
                                    }
                                }
                                else if (function.Code.Contains("battery"))
                                {
                                    // 0 - 100, step 25
                                    for (int i = 0; i <= 100; i += 25)
                                    {
                                        // Five steps i = 0, 25, 50, 75, 100, spread over the range
                                        // by dividing by 125. For 0 to 100: i = 0 covers 0 to
                                        // 19.999 (battery_0.png), i = 25 covers 20 to 39.999, and
                                        // i = 100 covers 80 to 100.
                                        var lower = range.Min + i * (range.Max - range.Min) / 125;
                                        var upper = i == 100 ? range.Max : range.Min + (i + 25) * (range.Max - range.Min) / 125 - EPSILON;

                                        StatusGraphic sg = new StatusGraphic(
                                            string.Format("{0}battery_{1}.png", ImagesStatusDir, i), lower, upper);
                                        sg.TargetRange.DecimalPlaces = v.Scale;
                                        sg.TargetRange.Suffix = string.IsNullOrEmpty(v.Unit) ? "" : " " + v.Unit;

                                        _controller.HS.AddStatusGraphicToFeature(featRef, sg);
                                    }
                                }
                                else
                                {
                                    // Any other integer gets one graphic spanning the whole range.
                                    StatusGraphic sg = new StatusGraphic(
                                        GetGraphicForSingleValue(_tuyaDevice.GetRealCategory(), function.Code, ""),
                                        range.Min, range.Max);

                                    // Replaces the graphic's range with the one carrying decimal
                                    // places and suffix, so values are shown formatted.
                                    sg.TargetRange = range;

                                    _controller.HS.AddStatusGraphicToFeature(featRef, sg);
                                }
                            }
                        }
                        break;
                    case "json":
                        {
                            if (function.Code == "colour_data" || function.Code == "colour_data_v2")
                            {
                                // The colour picker is added whether or not the function is
                                // StatusOnly.
                                StatusControl sc = new StatusControl(EControlType.ColorPicker);
                                sc.ControlUse = EControlUse.ColorControl;
                                _controller.HS.AddStatusControlToFeature(featRef, sc);

                                StatusGraphic sg = new StatusGraphic(
                                    GetGraphicForSingleValue(_tuyaDevice.GetRealCategory(), function.Code, ""), 0, "");
                                _controller.HS.AddStatusGraphicToFeature(featRef, sg);
                            }
                        }
                        break;
                }
            }
        }

        private static string MakeFirstLetterUpperCase(string s)
        {
            return s.First().ToString().ToUpper() + s.Substring(1);
        }

        /// <summary>
        /// Picks a mapping class by type, with the same branches as IsFunctionSupported, so every
        /// supported function gets a mapping; json codes other than colour_data get none.
        /// </summary>
        private void CreateFunctionMapping(int featRef, DeviceFunction function)
        {
            if (function != null)
            {
                BaseFunctionMapping fm = null;
                switch (function.Type.ToLower())
                {
                    case "boolean":
                        fm = new BooleanFunctionMapping(function.Code);
                        break;
                    case "enum":
                        fm = new EnumFunctionMapping(function);
                        break;
                    case "integer":
                        // Brightness is kept apart from plain integers, as in the control and
                        // graphic setup above.
                        if (function.Code.Contains("bright_value"))
                        {
                            fm = new BrightnessFunctionMapping(function);
                        }
                        else
                        {
                            fm = new IntegerFunctionMapping(function);
                        }
                        break;
                    case "json":
                        if (function.Code == "colour_data" || function.Code == "colour_data_v2")
                        {
                            fm = new ColorFunctionMapping(function.Code);
                        }
                        break;
                }

                if (fm != null)
                {
                    // The indexer overwrites, so a rebuild replaces the earlier mapping for the
                    // same ref.
                    _functionMappingsByFeature[featRef] = fm;
                    _functionMappingsByCode[fm.Code] = fm;
                }
            }
        }

        /// <summary>
        /// Redraws controls and graphics when creating, when the feature has no version stamp, or
        /// when its stamp is older than the running plugin; otherwise leaves them as they are.
        /// </summary>
        private void UpdateFeatureStatusControlsGraphicsForFunction(bool createDevices, int featRef, DeviceFunction function)
        {
            if (featRef != 0)
            {
                var v = Utils.GetDeviceVersion(featRef);
                if (createDevices || v == null || v < Assembly.GetEntryAssembly().GetName().Version)
                {
                    // Clearing first keeps existing controls and graphics from piling up on each
                    // rebuild.
                    _controller.HS.ClearStatusControlsByRef(featRef);
                    _controller.HS.ClearStatusGraphicsByRef(featRef);

                    CreateControlStatusPairsForFunction(featRef, function);

                    // Stamping afterwards lets later BuildMapping(false) calls skip this feature
                    // until the plugin version changes.
                    Utils.SetDeviceVersion(featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
        }

        private int CreateStateFeature()
        {
            string name = "State";

            // Tagged with StateCode so BuildMapping can find it again instead of creating a second
            // one.
            int featRef = _controller.CreateHsFeature(name, _tuyaDevice.DeviceId, StateCode, _rootDev.Ref);
            Logger.LogDebug("Created HS Feature {0}", name);

            return featRef;
        }

        private void UpdateStateFeatureStatusControlsGraphics(bool createDevices, int featRef)
        {
            if (featRef != 0)
            {
                var v = Utils.GetDeviceVersion(featRef);
                if (createDevices || v == null || v < Assembly.GetEntryAssembly().GetName().Version)
                {
                    _controller.HS.ClearStatusControlsByRef(featRef);
                    _controller.HS.ClearStatusGraphicsByRef(featRef);

                    // 0 is Offline and 1 is Online, matching the values UpdateDeviceStatus writes.
                    StatusGraphic sg = new StatusGraphic("images/HomeSeer/status/alarm.png", 0, "Offline");
                    _controller.HS.AddStatusGraphicToFeature(featRef, sg);

                    sg = new StatusGraphic("images/HomeSeer/status/ok.png", 1, "Online");
                    _controller.HS.AddStatusGraphicToFeature(featRef, sg);

                    Utils.SetDeviceVersion(featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
        }

        private HsDevice CreateRootDevice()
        {
            int deviceRef = _controller.CreateHsDevice(_tuyaDevice.Name, _tuyaDevice.DeviceId);
            Logger.LogDebug("Created Root HS Device for device {0}", _tuyaDevice.Name);

            // The controller creates the device by id and the device object is then fetched back
            // by its ref.
            return _controller.HS.GetDeviceByRef(deviceRef);
        }

        /// <summary>
        /// Applies one status value. It is cached first so the mapping sees the new value in
        /// _latestStatus; a mapping may return updates for several codes, and a numeric value, a
        /// string value, or both may be written. Exceptions are logged with their full stack trace.
        /// </summary>
        private void UpdateOneStatus(DeviceStatus status)
        {
            try
            {
                _latestStatus[status.Code.ToLower()] = status;

                _functions.TryGetValue(status.Code.ToLower(), out var found);

                // Lookup uses the lower-cased code, matching how mappings are keyed by function code.
                if (_functionMappingsByCode.ContainsKey(status.Code.ToLower()))
                {
                    foreach (var valueUpdate in _functionMappingsByCode[status.Code.ToLower()].GetValueUpdates(
                        status, _latestStatus))
                    {
                        // Updates for codes that have no feature are dropped.
                        if (_hsFeatures.ContainsKey(valueUpdate.Code))
                        {
                            if (valueUpdate.Value != null)
                            {
                                _controller.HS.UpdateFeatureValueByRef(_hsFeatures[valueUpdate.Code],
                                    valueUpdate.Value.Value);
                            }
                            if (valueUpdate.StringValue != null)
                            {
                                _controller.HS.UpdateFeatureValueStringByRef(_hsFeatures[valueUpdate.Code],
                                    valueUpdate.StringValue);
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// Writes 1 for online or 0 for offline to the State feature, then applies each status
        /// entry.
        /// </summary>
        public void UpdateDeviceStatus(Device device)
        {
            if (_stateFeatureRef != 0)
            {
                _controller.HS.UpdateFeatureValueByRef(_stateFeatureRef, device.Online ? 1 : 0);
            }

            foreach (var status in device.Status)
            {
                UpdateOneStatus(status);
            }
        }

        /// <summary>
        /// Each open-message status entry is a dictionary; entries missing "code" or "value" are
        /// skipped.
        /// </summary>
        public void UpdateDeviceStatusFromOpenMessage(OMDeviceUpdate update)
        {
            foreach (var s in update.Status)
            {
                if (s.ContainsKey("code") && s.ContainsKey("value"))
                {
                    DeviceStatus status = new DeviceStatus
                    {
                        Code = s["code"].ToString(),
                        Value = s["value"]
                    };
                    UpdateOneStatus(status);
                }
            }
        }

        public void Poll()
        {
            try
            {
                // Pulls the current status from the cloud client; a null result changes nothing.
                var status = _controller.Client.GetDeviceStatus(_tuyaDevice.DeviceId);
                if (status != null)
                {
                    foreach (var s in status)
                    {
                        UpdateOneStatus(s);
                    }
                }
            }
            catch(TuyaException ex)
            {
                // Tuya errors are logged by message only; any other exception is logged with its
                // stack trace.
                Logger.LogError(ex.Message);
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// Handles a HomeSeer control event for one feature; events for unmapped refs and mappings
        /// that return no commands are only logged.
        /// </summary>
        public void SetControlValue(ControlEvent cc)
        {
            try
            {
                if (_functionMappingsByFeature.ContainsKey(cc.TargetRef))
                {
                    // Commands are derived from the event and the latest cached status, so a
                    // mapping can, for example, keep other codes' current values.
                    var commands = _functionMappingsByFeature[cc.TargetRef].GetCommands(cc, _latestStatus);
                    bool result = false;

                    if (commands != null && commands.Commands != null && commands.Commands.Count > 0)
                    {
                        // try local control first
                        if (_localControl.Enabled)
                        {
                            // Commands are sent locally in order; the first failure stops the loop
                            // and leaves result false so the whole batch goes to the cloud.
                            foreach (var c in commands.Commands)
                            {
                                try
                                {
                                    // result holds the outcome of the last command sent, and the
                                    // loop breaks on the first false.
                                    result = _localControl.ControlDevice(c);
                                }
                                catch(TuyaLocalControlException ex)
                                {
                                    result = false;
                                    Logger.LogError(ex.Message);
                                    Logger.LogDebug("Local control failed, trying cloud control now");
                                }
                                if (!result)
                                {
                                    break;
                                }
                            }
                        }

                        // if it didn't work locally, try with cloud
                        if (!result)
                        {
                            try
                            {
                                // The cloud receives the full command set, including commands
                                // already sent locally before a failure.
                                result = _controller.Client.ControlDevice(_tuyaDevice.DeviceId, commands);
                            }
                            catch(TuyaException ex)
                            {
                                Logger.LogError(ex.Message);
                            }
                        }

                        // Successful commands are fed back through UpdateOneStatus as status, so
                        // HomeSeer shows the new values before the next poll or update arrives.
                        if (result)
                        {
                            // if it worked, update status in HS
                            foreach (var c in commands.Commands)
                            {
                                UpdateOneStatus(c);
                            }
                        }
                    }
                    else
                    {
                        Logger.LogError("No command found for device {0}, control value {1}",
                            cc.TargetRef, cc.ControlValue);
                    }
                }
                else
                {
                    Logger.LogError("No command mapping for device {0}", cc.TargetRef);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// Chooses an image path by checking rules in order, and the first match wins: the status
        /// names "off" and "on" come before any function code, then code-specific rules follow,
        /// with ok.png as the default. Example: work_mode with "colour" gives custom-color.png, and
        /// any code containing "scene" gives Scene-Pressed-1.png whatever the status. Comparisons
        /// on the status ignore case; comparisons on the code do not.
        /// </summary>
        private string GetGraphicForSingleValue(string category, string functionCode, string statusName)
        {
            var statusLower = statusName.ToLower();
            string graphic = "";

            if (statusLower == "off")
            {
                graphic = "images/HomeSeer/status/off.gif";
            }
            else if (statusLower == "on")
            {
                graphic = "images/HomeSeer/status/on.gif";
            }
            else if (functionCode.Contains("scene"))
            {
                graphic = "images/HomeSeer/status/Scene-Pressed-1.png";
            }
            else if (functionCode == "work_mode")
            {
                if (statusLower == "white")
                {
                    graphic = "images/HomeSeer/status/white.png";
                }
                else if (statusLower == "colour")
                {
                    graphic = "images/HomeSeer/status/custom-color.png";
                }
                else if (statusLower == "scene")
                {
                    graphic = "images/HomeSeer/status/Scene-Pressed-1.png";
                }
                else
                {
                    graphic = "images/HomeSeer/status/ok.png";
                }
            }
            else if (functionCode == "battery_state")
            {
                if (statusLower == "low")
                {
                    graphic = "images/HomeSeer/status/battery_0.png";
                }
                else if (statusLower == "middle")
                {
                    graphic = "images/HomeSeer/status/battery_50.png";
                }
                else if (statusLower == "high")
                {
                    graphic = "images/HomeSeer/status/battery_100.png";
                }
                else
                {
                    graphic = "images/HomeSeer/status/unknown.png";
                }
            }
            else if (functionCode == "watersensor_state")
            {
                graphic = "images/HomeSeer/status/water.gif";
            }
            else if (functionCode == "pir")
            {
                // Any pir status other than "none" is shown as motion.
                if (statusLower == "none")
                {
                    graphic = "images/HomeSeer/status/nomotion.gif";
                }
                else
                {
                    graphic = "images/HomeSeer/status/motion.gif";
                }
            }
            else if (functionCode == "co_state" || functionCode == "co2_state" || functionCode == "smoke_sensor_state")
            {
                graphic = "images/HomeSeer/status/alarmco.png";
            }
            else if (functionCode == "brigth_state")
            {
                if (statusLower == "low")
                {
                    graphic = "images/HomeSeer/status/luminance-00.png";
                }
                else if (statusLower == "middle")
                {
                    graphic = "images/HomeSeer/status/luminance-50.png";
                }
                else if (statusLower == "high")
                {
                    graphic = "images/HomeSeer/status/luminance-100.png";
                }
                else
                {
                    graphic = "images/HomeSeer/status/unknown.png";
                }
            }
            else if (functionCode.Contains("colour_data"))
            {
                graphic = "images/HomeSeer/status/custom-color.png";
            }
            else if (functionCode.Contains("countdown"))
            {
                graphic = "images/HomeSeer/status/timers.png";
            }
            else if (functionCode == "read_time" || functionCode == "rest_time")
            {
                graphic = "images/HomeSeer/status/timers.png";
            }
            else if (functionCode.Contains("temp_value"))
            {
                graphic = "images/HomeSeer/status/custom-color.png";
            }
            else if (functionCode == "va_temperature")
            {
                graphic = "images/HomeSeer/status/Thermometer-50.png";
            }
            else if (functionCode == "va_humidity")
            {
                graphic = "images/HomeSeer/status/water.gif";
            }
            else if (functionCode == "cur_current" || functionCode == "cur_voltage" || functionCode == "cur_power")
            {
                graphic = "images/HomeSeer/status/electricity.gif";
            }
            else
            {
                graphic = "images/HomeSeer/status/ok.png";
            }

            return graphic;
        }

        /// <summary>
        /// Builds the device config page with two preformatted labels: the function table and the
        /// raw device, each serialised as indented JSON.
        /// </summary>
        public string GetJuiConfigPage()
        {
            var functionsJson = JsonConvert.SerializeObject(_functions.Values, Formatting.Indented);
            var functionsView = new LabelView("functions", "Supported Functions:", functionsJson);
            functionsView.LabelType = ELabelType.Preformatted;

            var deviceJson = JsonConvert.SerializeObject(_tuyaDevice, Formatting.Indented);
            var deviceView = new LabelView("device", "Device:", deviceJson);
            deviceView.LabelType = ELabelType.Preformatted;

            return PageFactory.CreateDeviceConfigPage("device-properties", "Device Properties")
                .WithView(functionsView)
                .WithView(deviceView)
                .Page.ToJsonString();
        }
    }
}
