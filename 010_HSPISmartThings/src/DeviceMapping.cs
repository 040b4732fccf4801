/*
 * Links one SmartThings device to a HomeSeer root device and keeps the two in step. Each feature
 * of the root device stands for one component-and-capability pair. Init rebuilds the lookup of
 * existing features, can create missing ones, builds their status graphics and controls from
 * capability schemas, and keeps a command mapping for each feature. A control change from HomeSeer
 * goes through SetControlValue, which uses that mapping to send a SmartThings command and then
 * polls. Poll reads the device status back into feature values, driven by a one-shot timer that
 * re-arms after each run and guarded by a shared lock.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_SmartThings
{
    /// <summary>
    /// One instance serves one SmartThings device. Init must run before Poll or SetControlValue can
    /// do anything useful, because Poll returns early while _rootDev is null and SetControlValue
    /// finds no mapping until Init fills _commandMappings.
    /// </summary>
    class DeviceMapping
    {
        /// <summary>
        /// Component id whose features keep the bare capability name. Any other component id is
        /// appended to the feature name, so one capability on several components gives distinct
        /// names.
        /// </summary>
        private const string MainComponentId = "main";
        private const string PollingIntervalId = "pollinginterval";

        /// <summary>
        /// Thermostat and color control skip the generic schema handling, both when features are
        /// built and when Poll reads status.
        /// </summary>
        public const string ThermostatCapabilityId = "thermostat";
        public const string ColorControlCapabilityId = "colorControl";

        /// <summary>
        /// Ids that stand in for the two thermostat setpoints. They key _hsFeatures and are stored
        /// on the features, because one thermostat capability yields two HomeSeer features.
        /// </summary>
        private const string ThermostatCoolingSetpointSubCapabilityId = "thermostat.coolingSetpoint";
        private const string ThermostatHeatingSetpointSubCapabilityId = "thermostat.heatingSetpoint";

        private const string ThermostatCoolingSetpointSubCapabilityName = "Cooling Setpoint";
        private const string ThermostatHeatingSetpointSubCapabilityName = "Heating Setpoint";
        private const string ColorControlCapabilityName = "Color Control";

        /// <summary>
        /// Fallback bounds for a numeric attribute whose schema gives no minimum or maximum. For
        /// example, a schema with minimum 0 and no maximum becomes the range 0..1000000.
        /// </summary>
        private const double DefaultRangeStart = -100000;
        private const double DefaultRangeEnd = 1000000;

        /// <summary>
        /// Relative path prefix shared by every status image this class chooses.
        /// </summary>
        private const string ImagesStatusDir = "images/HomeSeer/status/";

        private STApi.Device _stDevice;
        private HsDevice _rootDev;
        /// <summary>
        /// Maps (component id, capability id) to a HomeSeer feature ref. Init loads it from the
        /// extra data stored on existing features, and entries are added as features are created.
        /// </summary>
        private Dictionary<Tuple<string,string>, int> _hsFeatures;
        /// <summary>
        /// Keyed by feature ref. Each value turns a control event on that feature into a
        /// SmartThings command, and it is rebuilt on every Init.
        /// </summary>
        private Dictionary<int, ICommandMapping> _commandMappings;

        /// <summary>
        /// Shared controller, used for HomeSeer calls, the SmartThings client, the capability
        /// catalog and the INI file.
        /// </summary>
        private Controller _controller = Controller.GetInstance();

        /// <summary>
        /// One-shot timer. StopPolling sets it to null and RestartPolling builds it again when
        /// needed.
        /// </summary>
        private System.Timers.Timer _pollTimer;
        /// <summary>
        /// Polling period in seconds. Zero or less leaves the timer unstarted, which turns off
        /// periodic polling.
        /// </summary>
        private int _pollInterval;


        // lock for the polling functions and status update functions
        private readonly Object _pollLock = new Object();

        /// <summary>
        /// Only stores the device definition and empty maps. No HomeSeer lookup happens until Init.
        /// </summary>
        public DeviceMapping(STApi.Device device)
        {
            _stDevice = device;
            _rootDev = null;
            _hsFeatures = new Dictionary<Tuple<string, string>, int>();
            _commandMappings = new Dictionary<int, ICommandMapping>();            
        }

        /// <summary>
        /// Clears both maps first so a repeated call starts clean. With createDevices false nothing
        /// is created: only capabilities that already have a feature get a command mapping, and
        /// their graphics are rebuilt only if the feature's stored version is outdated.
        /// </summary>
        public void Init(bool createDevices)
        {
            _rootDev = null;
            _hsFeatures.Clear();
            _commandMappings.Clear();

            // Looks up the root device by SmartThings device id and the type tag "device", the
            // same values CreateRootDevice passes when creating it.
            _rootDev = _controller.FindDeviceByIdAndType(_stDevice.DeviceId, "device");
            if (_rootDev != null)
            {
                // Keys each existing feature by the "component" and "capability" extra data
                // written when it was created. Dictionary.Add throws if two features carry the
                // same pair, and that exception leaves Init.
                foreach(var f in _rootDev.Features)
                {
                    var c = Utils.GetExtraData(f, "component");
                    var i = Utils.GetExtraData(f, "capability");
                    _hsFeatures.Add(new Tuple<string,string>(c, i), f.Ref);
                }
            }

            if (createDevices)
            {
                if (_rootDev == null)
                {
                    _rootDev = CreateRootDevice();
                }
                // Stamps the root with the running entry assembly's version. Features get the same
                // stamp after a rebuild, and the version test in the Update methods compares
                // against it.
                Utils.SetDeviceVersion(_rootDev.Ref, Assembly.GetEntryAssembly().GetName().Version);
            }

            foreach(var component in _stDevice.Components)
            {
                foreach(var capRef in component.Capabilities)
                {
                    // Handles each capability of each component on its own.
                    // BuildMappingForCapability catches its own exceptions, so one failing
                    // capability does not stop the rest.
                    BuildMappingForCapability(createDevices, component.Id, capRef.Id);
                }
            }

            // Reads the per-device key "<device id>###pollinginterval" from section DEVICES,
            // defaulting to "120" seconds. OnJuiConfigChange writes the same key. A non-numeric
            // stored value makes Convert.ToInt32 throw out of Init.
            _pollInterval = Convert.ToInt32(_controller.HS.GetINISetting("DEVICES", _stDevice.DeviceId + "###pollinginterval", "120", _controller.IniFile));

            // Passing true starts a first poll right away on a worker task, instead of waiting a
            // full interval.
            RestartPolling(true);
        }

        /// <summary>
        /// Only stops the poll timer. The feature maps and the HomeSeer devices are left as they
        /// are.
        /// </summary>
        public void Shut()
        {
            StopPolling();
        }

        /// <summary>
        /// Thermostat and color control go to handlers with a fixed layout. Any other capability
        /// needs an entry in the controller's capability catalog and a status other than
        /// "deprecated", or nothing is mapped. Exceptions are logged by message alone.
        /// </summary>
        public void BuildMappingForCapability(bool createDevices, string componentId, string capabilityId)
        {
            try
            {
                if (capabilityId == ThermostatCapabilityId)
                {
                    BuildMappingForThermostatCapability(createDevices, componentId);
                }
                else if (capabilityId == ColorControlCapabilityId)
                {
                    BuildMappingForColorControlCapability(createDevices, componentId);
                }
                else if (_controller.Capabilities.Capabilities.ContainsKey(capabilityId))
                {
                    var cap = _controller.Capabilities.Capabilities[capabilityId];
                    if (cap.status != "deprecated")
                    {
                        int featRef = 0;

                        var key = new Tuple<string, string>(componentId, capabilityId);
                        // On a miss, TryGetValue leaves featRef at 0. Everywhere in this class, 0
                        // means "no feature".
                        _hsFeatures.TryGetValue(key, out featRef);
                        if (createDevices && featRef == 0)
                        {
                            featRef = CreateFeatureForCapability(componentId, cap.id, cap.name);
                            _hsFeatures.Add(key, featRef);
                        }

                        // With createDevices false and no existing feature, featRef stays 0. The
                        // capability is then skipped entirely, and its commands get no mapping.
                        if (featRef != 0)
                        {
                            UpdateFeatureStatusControlsGraphicsForCapability(createDevices, featRef, componentId, cap);
                            // The mapping is built on every Init, even when graphics are current,
                            // because Init clears _commandMappings and nothing persists it.
                            CreateCommandMappingFromCapability(featRef, componentId, cap);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
            }
        }

        /// <summary>
        /// Names the feature after the capability: "Switch Level" on component "main" gives "Switch
        /// Level", and on component "light2" gives "Switch Level - light2". The component and
        /// capability ids go onto the feature so a later Init can key it.
        /// </summary>
        private int CreateFeatureForCapability(string componentId, string capabilityId, string capabilityName)
        {
            var locName = _controller.FindLocationName(_stDevice.LocationId);
            var roomName = _controller.FindRoomName(_stDevice.LocationId, _stDevice.RoomId);
            var featName = capabilityName;
            if (componentId != MainComponentId)
            {
                featName += " - " + componentId;
            }

            var hsRef = _controller.CreateHsFeature(featName, _stDevice.DeviceId, "device", componentId, capabilityId, locName, roomName, _rootDev.Ref);
            Logger.LogDebug("Created HS Feature {0}", featName);
            return hsRef;
        }

        /// <summary>
        /// Builds status graphics from the first entry of the attribute dictionary only. Its value
        /// type picks the layout. Other types, or a missing schema, value or attribute list, add
        /// nothing.
        /// </summary>
        private void CreateStatusFromAttributes(int featRef, Dictionary<string, STApi.STAttribute> attributes)
        {
            if (attributes != null && attributes.Count > 0)
            {
                var attr = attributes.First();
                var a = attr.Value;
                if (a.schema != null && a.schema.properties != null)
                {
                    var v = a.schema.properties.value;
                    var u = a.schema.properties.unit;
                    if (v != null)
                    {
                        switch (v.type)
                        {
                        case "integer":
                        case "number":
                            {
                                bool addInfo = false;
                                var range = new ValueRange(v.minimum ?? DefaultRangeStart, v.maximum ?? DefaultRangeEnd);
                                // Integer schemas show no decimals and number schemas show one, so
                                // a number 21.46 displays as 21.5.
                                range.DecimalPlaces = (v.type == "integer") ? 0 : 1;
                                range.Prefix = "";
                                // With one possible unit the suffix is fixed, for example "%"
                                // becomes " %". With several units the suffix is the
                                // additional-data token, and Poll writes the reported unit into
                                // the additional status data so the display follows the device.
                                if (u != null && u.enum_ != null && u.enum_.Count > 0)
                                {
                                    if (u.enum_.Count > 1)
                                    {
                                        range.Suffix = HsFeature.GetAdditionalDataToken(0);
                                        addInfo = true;
                                    }
                                    else
                                    {
                                        range.Suffix = " " + u.enum_[0];
                                    }
                                }
                                else
                                {
                                    range.Suffix = "";
                                }

                                // A level attribute with exactly 0..100 gets ten bands of 10. For
                                // example, i=0 covers 0..9.999 with dim-00.gif and i=10 covers
                                // 10..19.999 with dim-10.gif. The last band, i=90, stretches to
                                // 100 so a full level still has a graphic.
                                if (attr.Key.Contains("level") && range.Min == 0 && range.Max == 100)
                                {
                                    // HS haves build in dimmer graphics, but its easier to control with manual graphics and a manual control too
                                    for (int i = 0; i < 100; i += 10)
                                    {
                                        var r1 = (double)i;
                                        var r2 = (i == 90) ? 100 : i + 9.999;

                                        var graphic = new StatusGraphic($"{ImagesStatusDir}dim-{i.ToString("D2")}.gif", r1, r2) { TargetRange = { DecimalPlaces = range.DecimalPlaces, Suffix = range.Suffix} };
                                        graphic.HasAdditionalData = addInfo;
                                        _controller.HS.AddStatusGraphicToFeature(featRef, graphic);
                                    }
                                }
                                else if (attr.Key.Contains("battery") && range.Min == 0 && range.Max == 100)
                                {
                                    // Five battery graphics centred on 0, 25, 50, 75 and 100, each
                                    // clamped to 0..100. For example, i=0 gives 0..12.5, i=25
                                    // gives 12.551..37.5 and i=100 gives 87.551..100.
                                    for (int i = 0; i <= 100; i += 25)
                                    {
                                        var r1 = Math.Max(0, i - 12.449);
                                        var r2 = Math.Min(100, i + 12.500);
                                        var graphic = new StatusGraphic($"{ImagesStatusDir}battery_{i}.png", r1, r2) { TargetRange = { DecimalPlaces = range.DecimalPlaces, Suffix = range.Suffix } };
                                        graphic.HasAdditionalData = addInfo;
                                        _controller.HS.AddStatusGraphicToFeature(featRef, graphic);
                                    }
                                }
                                else
                                {
                                    // Any other numeric attribute gets one graphic over the whole
                                    // range. The empty status name means only the attribute-name
                                    // rules in GetGraphicForSingleValue can match.
                                    var graphic = new StatusGraphic(GetGraphicForSingleValue(attr.Key, ""), range) { HasAdditionalData = addInfo };
                                    _controller.HS.AddStatusGraphicToFeature(featRef, graphic);
                                }
                            }
                            break;
                        case "string":
                            {
                                // Enum strings become discrete values by position:
                                // ["open","closed"] gives value 0 labelled "Open" and value 1
                                // labelled "Closed". Poll turns a reported string back into the
                                // same index, so both sides rely on the schema's enum order. A
                                // string schema without an enum adds no graphics.
                                if (v.enum_ != null)
                                {
                                    for (int i = 0; i < v.enum_.Count; i++)
                                    {
                                        var e = v.enum_[i];
                                        var cap = MakeFirstLetterUpperCase(e);
                                        var graphic = new StatusGraphic(GetGraphicForSingleValue(attr.Key, e), i, cap);
                                        _controller.HS.AddStatusGraphicToFeature(featRef, graphic);
                                    }
                                }
                            }
                            break;
                        default:
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Upper-cases only the first character, so "off" becomes "Off", the form the control sort
        /// looks for. An empty string throws from First().
        /// </summary>
        private static string MakeFirstLetterUpperCase(string s)
        {
            return s.First().ToString().ToUpper() + s.Substring(1);
        }

        /// <summary>
        /// Accepts a command with no arguments or at most one required argument, because a control
        /// delivers a single value. A command with two required arguments is rejected, and optional
        /// arguments are not counted.
        /// </summary>
        private bool IsCommandSupportedAsHSControl(STApi.STCommand cmd)
        {
            if (cmd.arguments == null || cmd.arguments.Count(arg => arg.required) <= 1)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Returns false for a few fixed command-and-capability pairs. Both
        /// CreateControlsFromCommands and CreateCommandMappingFromCapability call it, so a skipped
        /// command is absent from both and their indexes stay aligned.
        /// </summary>
        private bool IsCommandNeededAsHSControl(STApi.STCapability capability, string cmd)
        {
            if ((capability.id == "audioMute" && cmd == "setMute") ||
                (capability.id == "mediaPlayback" && cmd == "setPlaybackStatus"))
            {
                return false;
            }
            if (capability.id == "audioVolume")
            {
                if (cmd == "volumeUp" || cmd == "volumeDown")
                {
                    return false;
                }
            }
            return true;
        }
        private void CreateControlsFromCommands(int featRef, STApi.STCapability capability)
        {
            var commands = capability.commands;
            if (commands != null && commands.Count > 0)
            {
                // index numbers every discrete button or list entry from 0. It must advance
                // exactly as in CreateCommandMappingFromCapability, so that TargetValue n here
                // sends the command stored under n there.
                var index = 0;
                var controls = new List<StatusControl>();
                foreach(var c in commands)
                {
                    if (!IsCommandSupportedAsHSControl(c.Value))
                    {
                        Logger.LogDebug("Command {0} not supported", c.Key);
                        continue;
                    }
                    if (!IsCommandNeededAsHSControl(capability, c.Key))
                    {
                        Logger.LogDebug("Command {0} ignored", c.Key);
                        continue;
                    }
                    
                    // A command with no arguments becomes one button. For example, commands "on"
                    // and "off" give button 0 "On" and button 1 "Off".
                    if (c.Value.arguments == null || c.Value.arguments.Count == 0)
                    {
                        var cap = MakeFirstLetterUpperCase(c.Key);
                        var control = new StatusControl(EControlType.Button) { TargetValue = index, Label = cap, IsInvalidStatusTarget = true };
                        controls.Add(control);
                        index += 1;
                    }
                    else
                    {
                        // Only the first required argument is used. If every argument is optional,
                        // arg is null and the command adds nothing here or in the mapping.
                        var arg = c.Value.arguments.Find(a => a.required);
                        if (arg != null && arg.schema != null)
                        {
                            switch (arg.schema.type)
                            {
                                case "string":
                                    {
                                        if (arg.schema.enum_ == null)
                                        {
                                            // This continue moves on to the next command, not just
                                            // out of the switch, matching the same skip in the
                                            // mapping builder.
                                            continue;
                                        }
                                        // Fewer than 11 enum values give one button each; 11 or
                                        // more give entries of a text select list. Either way each
                                        // value takes one index.
                                        var useButton = arg.schema.enum_.Count < 11;
                                        foreach (var e in arg.schema.enum_)
                                        {
                                            var cap = MakeFirstLetterUpperCase(e);
                                            var control = new StatusControl(useButton ? EControlType.Button : EControlType.TextSelectList) { TargetValue = index, Label = cap, IsInvalidStatusTarget = true };
                                            controls.Add(control);
                                            index += 1;
                                        }
                                    }
                                    break;
                                case "number":
                                case "integer":
                                    {
                                        // A slider is added only when both bounds are known. It
                                        // takes no index, so discrete controls after it continue
                                        // counting without a gap.
                                        if (arg.schema.minimum.HasValue && arg.schema.maximum.HasValue)
                                        {
                                            var control = new StatusControl(EControlType.ValueRangeSlider) {IsRange = true, TargetRange = new ValueRange(arg.schema.minimum.Value, arg.schema.maximum.Value), IsInvalidStatusTarget = true};
                                            controls.Add(control);
                                        }
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }

                // Moves "Off" to the front, then "On". Only display order changes: each control
                // keeps its TargetValue, so the mapping still matches. List.Sort is unstable, so
                // the relative order of the other controls is not guaranteed.
                controls.Sort((c1, c2) => c1.Label == "Off" ? -1 : c2.Label == "Off" ? 1 : c1.Label == "On" ? -1 : c2.Label == "On" ? 1 : 0);

                foreach(var c in controls)
                {
                    _controller.HS.AddStatusControlToFeature(featRef, c);
                }
            }
        }

        /// <summary>
        /// Applies the same filters, in the same order, as CreateControlsFromCommands, so index n
        /// here names the command behind the control with TargetValue n. Any change to one method
        /// has to be made in the other.
        /// </summary>
        private void CreateCommandMappingFromCapability(int featRef, string componentId, STApi.STCapability capability)
        {
            var commands = capability.commands;
            if (commands != null && commands.Count > 0)
            {
                var mapping = new GenericCommandMapping(componentId, capability.id);
                var index = 0;
                foreach(var c in commands)
                {
                    if (!IsCommandSupportedAsHSControl(c.Value))
                    {
                        Logger.LogDebug("Command {0} not supported", c.Key);
                        continue;
                    }
                    if (!IsCommandNeededAsHSControl(capability, c.Key))
                    {
                        Logger.LogDebug("Command {0} ignored", c.Key);
                        continue;
                    }

                    if (c.Value.arguments == null || c.Value.arguments.Count == 0)
                    {
                        mapping.AddSingleValueCommand(index, c.Key);
                        index += 1;
                    }
                    else
                    {
                        var arg = c.Value.arguments.Find(a => a.required);
                        if (arg != null && arg.schema != null)
                        {
                            switch (arg.schema.type)
                            {
                                case "string":
                                    {
                                        if (arg.schema.enum_ == null)
                                        {
                                            continue;
                                        }

                                        foreach (var e in arg.schema.enum_)
                                        {
                                            // Each enum value takes its own index with the same
                                            // command. For example, a command "setMode" with
                                            // ["auto","cool"] starting at index 2 stores 2 for
                                            // ("setMode","auto") and 3 for ("setMode","cool").
                                            mapping.AddSingleValueCommand(index, c.Key, e);
                                            index += 1;
                                        }
                                    }
                                    break;
                                case "number":
                                case "integer":
                                    {
                                        if (arg.schema.minimum.HasValue && arg.schema.maximum.HasValue)
                                        {
                                            // A range command is stored by its bounds rather than
                                            // by an index, and carries the argument's title and
                                            // type for building the request later.
                                            mapping.AddRangeCommand(arg.schema.minimum.Value, arg.schema.maximum.Value, c.Key, arg.schema.title, arg.schema.type);
                                        }
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
                // The mapping is stored even if every command was filtered out. The indexer
                // replaces any earlier mapping for this ref.
                _commandMappings[featRef] = mapping;
            }
        }

        /// <summary>
        /// Rebuilds controls and graphics only when forced, or when the feature's stored version is
        /// missing or older than the running assembly. A feature stamped 1.2.0 under a 1.3.0 build
        /// is rebuilt, while one stamped 1.3.0 is left alone.
        /// </summary>
        private void UpdateFeatureStatusControlsGraphicsForCapability(bool createDevices, int featRef, string componentId, STApi.STCapability capability)
        {
            if (featRef != 0)
            {
                var devVer = Utils.GetDeviceVersion(featRef);
                if (createDevices || devVer == null || devVer < Assembly.GetEntryAssembly().GetName().Version)
                {
                    // Clears first so the rebuilt set replaces the old controls and graphics
                    // instead of being added beside them.
                    _controller.HS.ClearStatusControlsByRef(featRef);
                    _controller.HS.ClearStatusGraphicsByRef(featRef);

                    CreateStatusFromAttributes(featRef, capability.attributes);
                    CreateControlsFromCommands(featRef, capability);

                    // Stamps the version last. If building fails midway, the old version stays and
                    // the next Init tries the rebuild again.
                    Utils.SetDeviceVersion(featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
        }

        /// <summary>
        /// A color feature carries a color picker and a single graphic. SetColorControlStatus
        /// writes the reported color as the feature's string, and ColorControlCommandMapping builds
        /// the commands.
        /// </summary>
        public void BuildMappingForColorControlCapability(bool createDevices, string componentId)
        {
            int featRef = 0;

            var key = new Tuple<string, string>(componentId, ColorControlCapabilityId);
            _hsFeatures.TryGetValue(key, out featRef);
            // Uses the same lookup-then-create pattern as generic capabilities, keyed by
            // (component, "colorControl").
            if (createDevices && featRef == 0)
            {
                featRef = CreateFeatureForCapability(componentId, ColorControlCapabilityId, ColorControlCapabilityName);
                _hsFeatures.Add(key, featRef);
            }

            if (featRef != 0)
            {
                UpdateFeatureStatusControlsGraphicsForColorControlCapability(createDevices, featRef, componentId);
                var mapping = new ColorControlCommandMapping(componentId);
                _commandMappings[featRef] = mapping;
            }
        }

        private void UpdateFeatureStatusControlsGraphicsForColorControlCapability(bool createDevices, int featRef, string componentId)
        {
            if (featRef != 0)
            {
                var devVer = Utils.GetDeviceVersion(featRef);
                if (createDevices || devVer == null || devVer < Assembly.GetEntryAssembly().GetName().Version)
                {
                    _controller.HS.ClearStatusControlsByRef(featRef);
                    _controller.HS.ClearStatusGraphicsByRef(featRef);

                    var control = new StatusControl(EControlType.ColorPicker) {ControlUse = EControlUse.ColorControl};
                    _controller.HS.AddStatusControlToFeature(featRef, control);

                    var graphic = new StatusGraphic($"{ImagesStatusDir}custom-color.png", 0, "");
                    _controller.HS.AddStatusGraphicToFeature(featRef, graphic);

                    Utils.SetDeviceVersion(featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
        }

        public void BuildMappingForThermostatCapability(bool createDevices, string componentId)
        {
            int featRef = 0;

            // Cooling setpoint
            var key = new Tuple<string, string>(componentId, ThermostatCoolingSetpointSubCapabilityId);
            _hsFeatures.TryGetValue(key, out featRef);
            if (createDevices && featRef == 0)
            {
                featRef = CreateFeatureForCapability(componentId, ThermostatCoolingSetpointSubCapabilityId, ThermostatCoolingSetpointSubCapabilityName);
                _hsFeatures.Add(key, featRef);
            }

            if (featRef != 0)
            {
                UpdateFeatureStatusControlsGraphicsForThermostatSetpoint(createDevices, featRef, componentId, true);
                var mapping = new ThermostatSetpointCommandMapping(componentId, true);
                _commandMappings[featRef] = mapping;
            }

            // Heating setpoint
            key = new Tuple<string, string>(componentId, ThermostatHeatingSetpointSubCapabilityId);
            featRef = 0;
            _hsFeatures.TryGetValue(key, out featRef);
            if (createDevices && featRef == 0)
            {
                featRef = CreateFeatureForCapability(componentId, ThermostatHeatingSetpointSubCapabilityId, ThermostatHeatingSetpointSubCapabilityName);
                _hsFeatures.Add(key, featRef);
            }

            if (featRef != 0)
            {
                UpdateFeatureStatusControlsGraphicsForThermostatSetpoint(createDevices, featRef, componentId, false);
                var mapping = new ThermostatSetpointCommandMapping(componentId, false);
                _commandMappings[featRef] = mapping;
            }
        }

        /// <summary>
        /// Gives the setpoint a number box and a graphic over 0..100 with one decimal. The suffix
        /// token shows the unit that SetThermostatStatus writes, so 72 with unit "F" displays as 72
        /// F. ControlUse marks the control as a cooling or heating setpoint.
        /// </summary>
        private void UpdateFeatureStatusControlsGraphicsForThermostatSetpoint(bool createDevices, int featRef, string componentId, bool cooling)
        {
            if (featRef != 0)
            {
                var devVer = Utils.GetDeviceVersion(featRef);
                if (createDevices || devVer == null || devVer < Assembly.GetEntryAssembly().GetName().Version)
                {
                    _controller.HS.ClearStatusControlsByRef(featRef);
                    _controller.HS.ClearStatusGraphicsByRef(featRef);

                    var range = new ValueRange(0, 100);
                    range.DecimalPlaces = 1;
                    range.Suffix = HsFeature.GetAdditionalDataToken(0);
                    var control = new StatusControl(EControlType.TextBoxNumber) { IsRange = true, TargetRange = range };
                    control.ControlUse = cooling ? EControlUse.CoolSetPoint : EControlUse.HeatSetPoint;
                    control.HasAdditionalData = true;
                    _controller.HS.AddStatusControlToFeature(featRef, control);

                    var graphic = new StatusGraphic(GetGraphicForSingleValue("setpoint", ""), range) {HasAdditionalData = true};
                    _controller.HS.AddStatusGraphicToFeature(featRef, graphic);

                    Utils.SetDeviceVersion(featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
        }

        /// <summary>
        /// Names the root device after the SmartThings label and resolves location and room names
        /// from their ids. The device object is returned because callers need its Ref.
        /// </summary>
        private HsDevice CreateRootDevice()
        {
            var locName = _controller.FindLocationName(_stDevice.LocationId);
            var roomName = _controller.FindRoomName(_stDevice.LocationId, _stDevice.RoomId);
            var hsRef = _controller.CreateHsDevice(_stDevice.Label, _stDevice.DeviceId, "device", locName, roomName);
            Logger.LogDebug("Created Root HS Device for device {0}", _stDevice.Label);
            return _controller.HS.GetDeviceByRef(hsRef);
        }

        /// <summary>
        /// Acts only when a color feature exists for the component and the status has a "color"
        /// entry. The reported value is written as the feature string, and null becomes an empty
        /// string.
        /// </summary>
        public void SetColorControlStatus(string componentId, STApi.CapabilityStatus status)
        {
            var key = new Tuple<string, string>(componentId, ColorControlCapabilityId);
            if (_hsFeatures.ContainsKey(key) && status.ContainsKey("color"))
            {
                var featRef = _hsFeatures[key];
                var hexColor = (string)status["color"].Value ?? string.Empty;
                _controller.HS.UpdateFeatureValueStringByRef(featRef, hexColor);
            }
        }

        public void SetThermostatStatus(string componentId, STApi.CapabilityStatus status)
        {
            var key = new Tuple<string, string>(componentId, ThermostatCoolingSetpointSubCapabilityId);
            if (_hsFeatures.ContainsKey(key) && status.ContainsKey("coolingSetpoint"))
            {
                var featRef = _hsFeatures[key];
                var state = status["coolingSetpoint"];
                var val = Convert.ToDouble(state.Value);
                var unit = state.Unit;
                _controller.HS.UpdatePropertyByRef(featRef, EProperty.AdditionalStatusData, new List<string>(){" " + unit});
                _controller.HS.UpdateFeatureValueByRef(featRef, val);
            }

            key = new Tuple<string, string>(componentId, ThermostatHeatingSetpointSubCapabilityId);
            if (_hsFeatures.ContainsKey(key) && status.ContainsKey("heatingSetpoint"))
            {
                var featRef = _hsFeatures[key];
                var state = status["heatingSetpoint"];
                var val = Convert.ToDouble(state.Value);
                var unit = state.Unit;
                _controller.HS.UpdatePropertyByRef(featRef, EProperty.AdditionalStatusData, new List<string>(){" " + unit});
                _controller.HS.UpdateFeatureValueByRef(featRef, val);
            }
        }

        /// <summary>
        /// Returns before Init has a root device, and for virtual devices, so neither makes a
        /// status request.
        /// </summary>
        public void Poll()
        {
            try
            {
                if (_rootDev == null || _stDevice.Type == STApi.DeviceIntegrationType.Virtual)
                {
                    return;
                }

                // The lock serializes polls from the timer, the startup task and SetControlValue,
                // so two status passes never interleave their feature updates.
                lock (_pollLock)
                {
                    var status = _controller.Client.GetDeviceStatus(_stDevice.DeviceId);
                    if (status != null)
                    {
                        foreach(var cs in status.Components)
                        {
                            foreach(var cap in cs.Value)
                            {
                                // Thermostat and color status go to their own setters, because
                                // their features do not follow the one-feature-per-capability
                                // layout.
                                if (cap.Key == ThermostatCapabilityId)
                                {
                                    SetThermostatStatus(cs.Key, cap.Value);
                                    continue;
                                }

                                if (cap.Key == ColorControlCapabilityId)
                                {
                                    SetColorControlStatus(cs.Key, cap.Value);
                                    continue;
                                }

                                STApi.STCapability c = null;
                                int hsRef = 0;
                                var ck = new Tuple<string, string>(cs.Key, cap.Key);
                                if (_controller.Capabilities.Capabilities.ContainsKey(cap.Key))
                                {
                                    c = _controller.Capabilities.Capabilities[cap.Key];
                                }
                                if (_hsFeatures.ContainsKey(ck))
                                {
                                    hsRef = _hsFeatures[ck];
                                }
                                
                                // Needs a feature, a catalog definition and at least one
                                // attribute. Only the first attribute is read, the same one
                                // CreateStatusFromAttributes built graphics from.
                                if (hsRef != 0 && c != null && c.attributes.Count > 0)
                                {
                                    var attr = c.attributes.First();
                                    var a = attr.Value;
                                    if (a.schema != null && a.schema.properties != null)
                                    {
                                        var v = a.schema.properties.value;
                                        var u = a.schema.properties.unit;
                                        if (cap.Value.ContainsKey(attr.Key))
                                        {
                                            var s = cap.Value[attr.Key];
                                            // dv stays 0 for unknown value types, a missing value
                                            // schema, or a string not found in the enum.
                                            var dv = 0.0;
                                            if (v != null)
                                            {
                                                switch (v.type)
                                                {
                                                case "integer":
                                                case "number":
                                                    {
                                                        dv = Convert.ToDouble(s.Value);
                                                        // Rewrites the unit only when the schema lists
                                                        // several units, matching features whose suffix is
                                                        // the additional-data token. A single unit is
                                                        // already fixed in the graphic's suffix.
                                                        if (s.Unit != null && u != null && u.enum_ != null && u.enum_.Count > 0)
                                                        {
                                                            if (u.enum_.Count > 1)
                                                            {
                                                                _controller.HS.UpdatePropertyByRef(hsRef, EProperty.AdditionalStatusData, new List<string>(){" " + s.Unit});
                                                            }
                                                        }
                                                    }
                                                    break;
                                                case "string":
                                                    {
                                                        if (v.enum_ != null)
                                                        {
                                                            // Turns the reported string into its enum position:
                                                            // with ["inactive","active"], "active" gives dv=1.
                                                            // The comparison is case-sensitive.
                                                            for (int i = 0; i < v.enum_.Count; i++)
                                                            {
                                                                if (v.enum_[i] == (string) s.Value)
                                                                {
                                                                    dv = i;
                                                                    break;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    break;
                                                default:
                                                    break;
                                                }
                                            }
                                            _controller.HS.UpdateFeatureValueByRef(hsRef, dv);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (STApi.STException e)
            {
                // SmartThings API errors are logged by message alone. Any other exception, such as
                // a failed conversion, is logged in full below.
                Logger.LogError(e.Message);
            }
            catch (Exception e)
            {
                Logger.LogError(e.ToString());
            }
        }

        /// <summary>
        /// Finds the mapping for the event's target feature, asks it for one command and sends a
        /// request holding just that command. Failures are logged, not thrown.
        /// </summary>
        public void SetControlValue(ControlEvent cc)
        {
            try
            {
                var request = new STApi.DeviceCommandsRequest() {Commands = new List<STApi.DeviceCommand>()};
                if (_commandMappings.ContainsKey(cc.TargetRef))
                {
                    var command = _commandMappings[cc.TargetRef].GetCommand(cc);
                    // A null command means the mapping had no entry for this control value, so
                    // nothing is sent.
                    if (command != null)
                    {
                        request.Commands.Add(command);
                        _controller.Client.ExecuteDeviceCommands(request, _stDevice.DeviceId);
                        // also query the device and update the status
                        Thread.Sleep(500);
                        // Runs after a half-second pause that blocks the caller. Poll takes
                        // _pollLock, so it also waits for any timer poll already in progress.
                        Poll();
                    }
                    else
                    {
                        Logger.LogError("No command found for device {0}, control value {1}", cc.TargetRef, cc.ControlValue);
                    }
                }
                else
                {
                    Logger.LogError("No command mapping for device {0}", cc.TargetRef);
                }
            }
            catch (STApi.STException e)
            {
                Logger.LogError(e.Message);
            }
            catch (Exception e)
            {
                Logger.LogError(e.ToString());
            }
        }


        /// <summary>
        /// Chooses an image from the attribute name and the lower-cased status. attributeName is
        /// compared case-sensitively. The first matching branch wins, and nostatus.gif is the
        /// fallback.
        /// </summary>
        private string GetGraphicForSingleValue(string attributeName, string statusName)
        {
            string name = statusName.ToLower();
            string graphic = $"{ImagesStatusDir}nostatus.gif";
            // Branches for specific attributes come first. "inactive" for motion gets
            // nomotion.gif, while for other attributes it reaches the generic off.gif.
            if (attributeName == "motion")
            {
                if (name == "active")
                {
                    graphic = $"{ImagesStatusDir}motion.gif";
                }
                else if (name == "inactive")
                {
                    graphic = $"{ImagesStatusDir}nomotion.gif";
                }
            }
            else if (attributeName == "button")
            {
                if (name == "pushed" || name == "down" || name == "up")
                {
                    graphic = $"{ImagesStatusDir}Scene-Pressed-1.png";
                }
                else if (name == "held" || name == "down_hold" || name == "up_hold")
                {
                    graphic = $"{ImagesStatusDir}Scene-Held.png";
                }
                else if (name == "double" || name == "pushed_2x" || name == "down_2x" || name == "up_2x")
                {
                    graphic = $"{ImagesStatusDir}Scene-Pressed-2.png";
                }
                else if (name == "pushed_3x" || name == "down_3x" || name == "up_3x")
                {
                    graphic = $"{ImagesStatusDir}Scene-Pressed-3.png";
                }
                else if (name == "pushed_4x" || name == "down_4x" || name == "up_4x")
                {
                    graphic = $"{ImagesStatusDir}Scene-Pressed-4.png";
                }
                else if (name == "pushed_5x" || name == "down_5x" || name == "up_5x")
                {
                    graphic = $"{ImagesStatusDir}Scene-Pressed-5.png";
                }
            }
            else if (attributeName == "playbackStatus")
            {
                if (name == "pause")
                {
                    graphic = $"{ImagesStatusDir}pause.png";
                }
                else if (name == "play")
                {
                    graphic = $"{ImagesStatusDir}play.png";
                }
                else if (name == "stop")
                {
                    graphic = $"{ImagesStatusDir}stop.png";
                }
                else if (name == "fast forward")
                {
                    graphic = $"{ImagesStatusDir}fastforward.png";
                }
                else if (name == "rewind")
                {
                    graphic = $"{ImagesStatusDir}rewind.png";
                }
            }
            else if (attributeName == "playbackShuffle")
            {
                if (name == "disabled")
                {
                    graphic = $"{ImagesStatusDir}modeoff.png";
                }
                else if (name == "enabled")
                {
                    graphic = $"{ImagesStatusDir}shuffle.png";
                }
            }
            else if (attributeName == "playbackRepeatMode")
            {
                if (name == "all")
                {
                    graphic = $"{ImagesStatusDir}repeat.png";
                }
                else if (name == "off")
                {
                    graphic = $"{ImagesStatusDir}modeoff.png";
                }
                else if (name == "one")
                {
                    graphic = $"{ImagesStatusDir}repeat1.png";
                }
            }
            else if (attributeName == "thermostatFanMode")
            {
                if (name == "auto")
                {
                    graphic = $"{ImagesStatusDir}fan-auto.png";
                }
                else
                {
                    graphic = $"{ImagesStatusDir}fan-on";
                }
            }
            else if (attributeName == "thermostatMode" || attributeName == "airConditionerMode" || attributeName == "thermostatOperatingState")
            {
                if (name == "auto")
                {
                    graphic = $"{ImagesStatusDir}auto-mode.png";
                }
                else if (name == "emergency heat")
                {
                    graphic = $"{ImagesStatusDir}AuxHeat.png";
                }
                else if (name == "off" || name == "idle")
                {
                    graphic = $"{ImagesStatusDir}off.gif";
                }
                else if (name == "eco")
                {
                    graphic = $"{ImagesStatusDir}green.png";
                }
                else if (name.Contains("cool"))
                {
                    graphic = $"{ImagesStatusDir}Cool.png";
                }
                else if (name.Contains("dry"))
                {
                    graphic = $"{ImagesStatusDir}water.gif";
                }
                else if (name.Contains("fan"))
                {
                    graphic = $"{ImagesStatusDir}fan-on.png";
                }
                else if (name.Contains("heat"))
                {
                    graphic = $"{ImagesStatusDir}Heat.png";
                }
            }
            else if (name == "present")
            {
                graphic = $"{ImagesStatusDir}home.png";
            }
            else if (name == "not present")
            {
                graphic = $"{ImagesStatusDir}away.png";
            }
            else if (name == "muted")
            {
                graphic = $"{ImagesStatusDir}mute.png";
            }
            else if (name == "unmuted")
            {
                graphic = $"{ImagesStatusDir}volumeup.png";
            }
            else if (name == "on" || name == "active")
            {
                graphic = $"{ImagesStatusDir}on.gif";
            }
            else if (name == "off" || name == "inactive")
            {
                graphic = $"{ImagesStatusDir}off.gif";
            }
            else if (name.Contains("clos"))
            {
                graphic = $"{ImagesStatusDir}closed.png";
            }
            else if (name.Contains("open"))
            {
                graphic = $"{ImagesStatusDir}open.png";
            }
            else if (name.Contains("unlocked"))
            {
                graphic = $"{ImagesStatusDir}unlocked.gif";
            }
            else if (name.Contains("locked"))
            {
                graphic = $"{ImagesStatusDir}locked.gif";
            }
            else if (name == "clear" || name == "tested" || name == "not detected")
            {
                graphic = $"{ImagesStatusDir}ok.png";
            }
            else if (name == "detected")
            {
                graphic = $"{ImagesStatusDir}alarm.png";
            }
            else if (name == "wet" || name == "dry")
            {
                graphic = $"{ImagesStatusDir}water.gif";
            }
            else if (attributeName.Contains("color"))
            {
                graphic = $"{ImagesStatusDir}custom-color.png";
            }
            else if (attributeName.Contains("temperature") || attributeName.Contains("setpoint"))
            {
                graphic = $"{ImagesStatusDir}Thermometer-50.png";
            }
            else if (attributeName.Contains("volume"))
            {
                graphic = $"{ImagesStatusDir}volumeup.png";
            }
            else if (attributeName.Contains("energy") || attributeName.Contains("power") || attributeName.Contains("voltage"))
            {
                graphic = $"{ImagesStatusDir}electricity.gif";
            }
            else if (attributeName.Contains("humidity"))
            {
                graphic = $"{ImagesStatusDir}water.gif";
            }
            else if (attributeName.Contains("illuminance"))
            {
                graphic = $"{ImagesStatusDir}luminance-100.png";
            }
            else if (attributeName.Contains("ultraviolet"))
            {
                graphic = $"{ImagesStatusDir}ultraviolet.png";
            }
            else if (attributeName.Contains("fan"))
            {
                graphic = $"{ImagesStatusDir}fan-on.png";
            }

            return graphic;
        }

        /// <summary>
        /// Builds the device settings page as JSON: a read-only, indented dump of the SmartThings
        /// definition, and an input prefilled with the current interval in seconds. The input's id
        /// is what OnJuiConfigChange looks for.
        /// </summary>
        public string GetJuiConfigPage()
        {
            var jsonStr = JsonConvert.SerializeObject(_stDevice, Formatting.Indented);
            var definitionLabel = new LabelView("definition", "Definition:", jsonStr) { LabelType = ELabelType.Preformatted };

            var pollingView = new InputView(PollingIntervalId, "Polling Interval in seconds", _pollInterval.ToString(), EInputType.Number);

            var page = PageFactory.CreateDeviceConfigPage("device-properties", "Device Properties").WithView(definitionLabel).WithView(pollingView);
            return page.Page.ToJsonString();
        }

        /// <summary>
        /// Acts only on the polling-interval view. The value is saved to the same INI key Init
        /// reads, and the timer is replaced. The method returns true in every case that does not
        /// throw. A non-numeric entry makes Convert.ToInt32 throw out of this method.
        /// </summary>
        public bool OnJuiConfigChange(Page page)
        {
            foreach (var v in page.Views)
            {
                if (v.Id == PollingIntervalId)
                {
                    var iv = v as InputView;
                    if (iv != null)
                    {
                        _pollInterval = Convert.ToInt32(iv.Value);

                        _controller.HS.SaveINISetting("DEVICES", _stDevice.DeviceId + "###pollinginterval", _pollInterval.ToString(), _controller.IniFile);

                        // No immediate poll here: the new timer waits a full interval counted from
                        // now.
                        StopPolling();
                        RestartPolling();
                    }

                }
            }
            return true;
        }

        /// <summary>
        /// With runNow, Poll is queued on the thread pool and not awaited. Interval is in
        /// milliseconds, so 120 seconds becomes 120000.
        /// </summary>
        private void RestartPolling(bool runNow = false)
        {
            if (runNow)
            {
                Task.Run((() => 
                {
                    Poll();
                }));
            }

            if (_pollTimer == null)
            {
                // we want to control next Timer start our self when one poll run is finished
                _pollTimer = new System.Timers.Timer();
                _pollTimer.AutoReset = false;
                _pollTimer.Elapsed += OnPollTimerEvent;
            }
            // A zero or negative interval leaves the timer created but unstarted, so no timed poll
            // happens.
            if (_pollInterval > 0)
            {
                _pollTimer.Interval = _pollInterval * 1000;
                _pollTimer.Start();
            }
        }

        /// <summary>
        /// Setting the field to null makes the next RestartPolling build a fresh timer with its own
        /// Elapsed handler.
        /// </summary>
        private void StopPolling()
        {
            if (_pollTimer != null)
            {
                _pollTimer.Stop();
                _pollTimer = null;
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread. Restarting in finally measures the next interval from the
        /// end of this poll, and an exception never ends the polling cycle.
        /// </summary>
        private void OnPollTimerEvent(object sender, ElapsedEventArgs e)
        {
            try
            {
                Poll();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            finally
            {
                // restart the Timer
                RestartPolling();
            }
        }
    }
}
