/*
 * Maps one Google Nest thermostat from the Smart Device Management API onto a HomeSeer device with
 * child features for ambient temperature, heat and cool setpoints, HVAC mode, HVAC status, fan,
 * humidity and, when the device reports the eco trait, eco mode. The constructor reads the
 * device's traits once to decide which modes are supported. CreateUpdateHsFeatures uses those
 * flags to create or rebuild the features and stores each feature ref in a field.
 * UpdateFeatureValues later copies trait values into those refs, converting Celsius to Fahrenheit
 * when the controller is set to Fahrenheit, and skips any ref still at 0. ControlDevices runs user
 * commands on a background task, sends fan, mode and eco commands directly, and merges setpoint
 * changes into one setpoint command chosen by the current HVAC mode.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;


namespace HSPI_GoogleNest.DeviceMappings
{
    /// <summary>
    /// Uses _hs, _controller, _nestDevice, _hsDeviceRef, Id and Logger, which this class does not
    /// declare, to reach HomeSeer, the controller and the SDM device data.
    /// </summary>
    internal class ThermostatMapping : DeviceMapping
    {
        #region Constants
        /// <summary>
        /// Mode names match the SDM mode strings, so ToString builds command and availableModes
        /// values and Enum.TryParse reads the reported mode. The integer values double as the HVAC
        /// Mode feature values and button targets. UNKNOWN is the result when no mode can be read.
        /// </summary>
        private enum HVACMode
        {
            UNKNOWN = -1,
            OFF = 0,
            HEAT = 1,
            COOL = 2,
            HEATCOOL = 3,
        }

        /// <summary>
        /// Added to the lower bound of each temperature band so neighbouring bands do not share an
        /// end point. For example, in Fahrenheit a value of exactly 10 falls in the 0–10 band, and
        /// the 10–20 band starts at 10.0001.
        /// </summary>
        private const double EPSILON = 0.0001;
        /// <summary>
        /// Keys into the SDM device's trait dictionary; each trait value is read as a JObject.
        /// </summary>
        private const string TEMPERATURE_TRAIT = "sdm.devices.traits.Temperature";
        private const string HUMIDITY_TRAIT = "sdm.devices.traits.Humidity";
        private const string FAN_TRAIT = "sdm.devices.traits.Fan";
        private const string THERMOSTAT_MODE_TRAIT = "sdm.devices.traits.ThermostatMode";
        private const string THERMOSTAT_HVAC_TRAIT = "sdm.devices.traits.ThermostatHvac";
        private const string THERMOSTAT_ECO_TRAIT = "sdm.devices.traits.ThermostatEco";
        private const string THERMOSTAT_TEMPERATURE_SETPOINT_TRAIT = "sdm.devices.traits.ThermostatTemperatureSetpoint";
        #endregion

        #region Fields
        /// <summary>
        /// HomeSeer refs of the child features, filled by the CreateUpdate methods. A ref of 0
        /// means the feature has not been created for this device, and UpdateFeatureValues skips
        /// any ref that is not above 0.
        /// </summary>
        protected int _humidityFeatureRef;
        protected int _ambientTemperatureFeatureRef;
        protected int _fanFeatureRef;
        protected int _hvacModeFeatureRef;
        protected int _hvacStatusFeatureRef;
        protected int _ecoModeFeatureRef;
        protected int _targetTempLowFeatureRef;
        protected int _targetTempHighFeatureRef;
        /// <summary>
        /// Capabilities decided once in the constructor. They choose which features and which mode
        /// buttons are built, so a change in the device's traits is only picked up by a new mapping
        /// instance.
        /// </summary>
        private bool _ecoSupported;
        private bool _coolSupported;
        private bool _heatSupported;
        /// <summary>
        /// Time of the last setpoint command actually sent. It starts at DateTime's default value,
        /// so the first change always passes the two-second spacing check in ControlDevices.
        /// </summary>
        private DateTime _lastTargetTempChange;
        #endregion

        #region Constructor
        /// <summary>
        /// Reads the thermostat's traits to set the supported flags before any feature is built;
        /// all feature refs start at 0.
        /// </summary>
        public ThermostatMapping(Google.Apis.SmartDeviceManagement.v1.Data.GoogleHomeEnterpriseSdmV1Device nestDevice) : base(nestDevice)
        {
            _deviceType = EDeviceType.Thermostat;
            _humidityFeatureRef = 0;
            _ambientTemperatureFeatureRef = 0;
            _fanFeatureRef = 0;
            _hvacModeFeatureRef = 0;
            _hvacStatusFeatureRef = 0;
            _ecoModeFeatureRef = 0;
            _targetTempLowFeatureRef = 0;
            _targetTempHighFeatureRef = 0;
            // Eco support depends only on whether the eco trait is present, not on its content.
            _ecoSupported = _nestDevice.Traits.ContainsKey(THERMOSTAT_ECO_TRAIT);

            // Check supported modes
            if (_nestDevice.Traits.ContainsKey(THERMOSTAT_MODE_TRAIT))
            {
                // Starts empty, so if the mode trait lacks availableModes, both heat and cool end
                // up unsupported.
                var modes = new List<string>();
                JObject? thermostatModeTrait = (JObject)_nestDevice.Traits[THERMOSTAT_MODE_TRAIT];
                if (thermostatModeTrait.ContainsKey("availableModes"))
                {
                    modes = thermostatModeTrait["availableModes"].ToObject<List<string>>();
                }

                // Matches the enum names against the reported strings. For example, availableModes
                // of HEAT and OFF makes heat supported and cool not, so only the low setpoint and
                // the Heat button are created.
                _heatSupported = modes.Contains(HVACMode.HEAT.ToString());
                _coolSupported = modes.Contains(HVACMode.COOL.ToString());
            }
            else
            {
                // With no mode trait at all, both directions are assumed available, which yields
                // both setpoint features and the Auto button.
                _heatSupported = true;
                _coolSupported = true;
            }
        }
        #endregion

        #region Properties
        protected override string DefaultName => "Nest Thermostat";
        #endregion

        #region Methods
        /// <summary>
        /// Builds or refreshes every feature of the thermostat device, then each feature method
        /// stores its ref in a field. Which setpoint features exist depends on the supported flags.
        /// Both flags give Low and High features. Heat only gives a single low-side feature named
        /// Target Temperature, and cool only gives a single high-side one. With neither flag set,
        /// both setpoint refs stay 0.
        /// </summary>
        protected override void CreateUpdateHsFeatures(bool forceUpdate)
        {
            var dev = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
            if (dev is null)
            {
                Logger.LogError($"Cannot load device #{_hsDeviceRef}");
                return;
            }

            // The device is loaded first so that a missing device ends the method before the base
            // step or any feature work runs.
            base.CreateUpdateHsFeatures(forceUpdate);

            CreateUpdateAmbientTemperatureFeature(dev, forceUpdate);

            if (_heatSupported && _coolSupported)
            {
                _targetTempLowFeatureRef = CreateUpdateTargetTemperatureFeature(dev, forceUpdate, "Target Temperature Low", isLowTarget: true);
                _targetTempHighFeatureRef = CreateUpdateTargetTemperatureFeature(dev, forceUpdate, "Target Temperature High", isLowTarget: false);
            }
            else if (_heatSupported)
            {
                _targetTempLowFeatureRef = CreateUpdateTargetTemperatureFeature(dev, forceUpdate, "Target Temperature", isLowTarget: true);
            }
            else if (_coolSupported)
            {
                _targetTempHighFeatureRef = CreateUpdateTargetTemperatureFeature(dev, forceUpdate, "Target Temperature", isLowTarget: false);
            }

            // Mode, status, fan and humidity features are built for every thermostat regardless of
            // its traits; their values are only written later when the matching trait is present.
            CreateUpdateHvacModeFeature(dev, forceUpdate);
            CreateUpdateHvacStatusFeature(dev, forceUpdate);
            CreateUpdateFanFeature(dev, forceUpdate);
            CreateUpdateHumidityFeature(dev, forceUpdate);

            // The eco feature is only built when the eco trait exists, so otherwise
            // _ecoModeFeatureRef stays 0 and eco values are not written.
            if (_ecoSupported)
            {
                CreateUpdateEcoModeFeature(dev, forceUpdate);
            }
        }

        /// <summary>
        /// Finds the humidity feature by its "type" extra data, or creates it with that key. It
        /// then rebuilds the single 0–100 % graphic when the stored feature version is missing, is
        /// older than the running assembly's version, or forceUpdate is set. The feature has no
        /// controls and only displays the value written by UpdateFeatureValues. Each CreateUpdate
        /// method here follows the same find-or-create and version-check pattern.
        /// </summary>
        protected void CreateUpdateHumidityFeature(HsDevice dev, bool forceUpdate)
        {
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == "humidity");
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature("humidity", "Humidity");
            else
                fRef = currentFeature.Ref;

            // The version is stamped at the end of the rebuild, so graphics are rebuilt once after
            // each assembly upgrade rather than on every start.
            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                // Existing controls and graphics are cleared before new ones are added, so a
                // rebuild does not append duplicates.
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);

                var sG = new StatusGraphic("images/HomeSeer/status/water.gif", new ValueRange(0, 100)
                {
                    DecimalPlaces = 0,
                    Prefix = "",
                    Suffix = " %"
                });
                _hs.AddStatusGraphicToFeature(fRef, sG);

                // Types the feature as a thermostat humidity status so HomeSeer can recognise its
                // role.
                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatStatus, (int)EThermostatStatusFeatureSubType.Humidity);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            _humidityFeatureRef = fRef;
        }

        /// <summary>
        /// Builds twelve thermometer graphics covering −200 to 200 in the controller's unit, one
        /// image per band of about 10 °F or the matching Celsius step. Values show one decimal with
        /// a °C or °F suffix. The unit is fixed into the graphics when they are built, so a later
        /// unit change appears only after a rebuild.
        /// </summary>
        protected void CreateUpdateAmbientTemperatureFeature(HsDevice dev, bool forceUpdate)
        {
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == "ambient_temp");
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature("ambient_temp", "Ambient Temperature");
            else
                fRef = currentFeature.Ref;

            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);

                // The Celsius bounds are the Fahrenheit bounds converted and rounded to whole
                // degrees. For example, 50 °F becomes 10 °C and 70 °F becomes 21 °C.
                bool celsius = _controller!.UseCelsius;
                // The first band takes everything from −200 up to 0 °F or −18 °C. The last band
                // runs from 100 °F or 38 °C up to 200, so the bands span every plausible reading.
                var sG = new StatusGraphic("images/HomeSeer/status/Thermometer-00.png", new ValueRange(-200, (celsius ? -18 : 0)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-10.png", new ValueRange((celsius ? -18 : 0) + EPSILON, (celsius ? -12 : 10)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-20.png", new ValueRange((celsius ? -12 : 10) + EPSILON, (celsius ? -7 : 20)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-30.png", new ValueRange((celsius ? -7 : 20) + EPSILON, (celsius ? -1 : 30)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-40.png", new ValueRange((celsius ? -1 : 30) + EPSILON, (celsius ? 4 : 40)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-50.png", new ValueRange((celsius ? 4 : 40) + EPSILON, (celsius ? 10 : 50)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-60.png", new ValueRange((celsius ? 10 : 50) + EPSILON, (celsius ? 16 : 60)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-70.png", new ValueRange((celsius ? 16 : 60) + EPSILON, (celsius ? 21 : 70)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-80.png", new ValueRange((celsius ? 21 : 70) + EPSILON, (celsius ? 27 : 80)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-90.png", new ValueRange((celsius ? 27 : 80) + EPSILON, (celsius ? 32 : 90)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-100.png", new ValueRange((celsius ? 32 : 90) + EPSILON, (celsius ? 38 : 100)))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-110.png", new ValueRange((celsius ? 38 : 100) + EPSILON, 200))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatStatus, (int)EThermostatStatusFeatureSubType.Temperature);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            _ambientTemperatureFeatureRef = fRef;
        }

        /// <summary>
        /// Fan feature with Off and On buttons at values 0 and 1. These are the same values
        /// UpdateFeatureValues writes from the fan timer mode and the only values ControlDevices
        /// accepts for the fan.
        /// </summary>
        protected void CreateUpdateFanFeature(HsDevice dev, bool forceUpdate)
        {
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == "fan");
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature("fan", "Fan");
            else
                fRef = currentFeature.Ref;

            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);

                var sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                {
                    Label = "Off",
                    TargetValue = 0,
                    ControlUse = EControlUse.ThermModeOff
                };
                _hs.AddStatusControlToFeature(fRef, sCtrl);
                var sG = new StatusGraphic("images/HomeSeer/status/fan-state-off.png",
                                           0, "Off");
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                {
                    Label = "On",
                    TargetValue = 1,
                    ControlUse = EControlUse.ThermFanOn
                };
                _hs.AddStatusControlToFeature(fRef, sCtrl);
                sG = new StatusGraphic("images/HomeSeer/status/fan-state-on.png",
                                                                1, "On");
                _hs.AddStatusGraphicToFeature(fRef, sG);

                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatControl, (int)EThermostatControlFeatureSubType.FanModeSet);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            _fanFeatureRef = fRef;
        }

        /// <summary>
        /// The HVAC Mode feature always gets an Off button and graphic. Heat and Cool are added
        /// only when supported, and Auto (HEATCOOL) only when both are. Each target value is the
        /// HVACMode integer, which is what UpdateFeatureValues writes and what ControlDevices turns
        /// back into a mode name.
        /// </summary>
        protected void CreateUpdateHvacModeFeature(HsDevice dev, bool forceUpdate)
        {
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == "hvac_mode");
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature("hvac_mode", "HVAC Mode");
            else
                fRef = currentFeature.Ref;

            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);

                var sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                {
                    Label = "Off",
                    TargetValue = (double)HVACMode.OFF,
                    ControlUse = EControlUse.ThermModeOff
                };
                _hs.AddStatusControlToFeature(fRef, sCtrl);
                var sG = new StatusGraphic("images/HomeSeer/status/off.gif",
                                                                (double)HVACMode.OFF, "");
                _hs.AddStatusGraphicToFeature(fRef, sG);

                if (_heatSupported)
                {
                    sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                    {
                        Label = "Heat",
                        TargetValue = (double)HVACMode.HEAT,
                        ControlUse = EControlUse.ThermModeHeat
                    };
                    _hs.AddStatusControlToFeature(fRef, sCtrl);
                    sG = new StatusGraphic("images/HomeSeer/status/heating.png",
                                                                    (double)HVACMode.HEAT, "");
                    _hs.AddStatusGraphicToFeature(fRef, sG);
                }

                if (_coolSupported)
                {
                    sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                    {
                        Label = "Cool",
                        TargetValue = (double)HVACMode.COOL,
                        ControlUse = EControlUse.ThermModeCool
                    };
                    _hs.AddStatusControlToFeature(fRef, sCtrl);
                    sG = new StatusGraphic("images/HomeSeer/status/cooling.png",
                                                                    (double)HVACMode.COOL, "");
                    _hs.AddStatusGraphicToFeature(fRef, sG);
                }

                if (_heatSupported && _coolSupported)
                {
                    sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                    {
                        Label = "Auto",
                        TargetValue = (double)HVACMode.HEATCOOL,
                        ControlUse = EControlUse.ThermModeAuto
                    };
                    _hs.AddStatusControlToFeature(fRef, sCtrl);
                    sG = new StatusGraphic("images/HomeSeer/status/auto-mode.png", (double)HVACMode.HEATCOOL, "");
                    _hs.AddStatusGraphicToFeature(fRef, sG);
                }

                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatControl, (int)EThermostatControlFeatureSubType.ModeSet);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            _hvacModeFeatureRef = fRef;
        }

        /// <summary>
        /// HVAC Status is display-only. Its graphics for Idle 0, Heating 1 and Cooling 2 match the
        /// values UpdateFeatureValues derives from the reported statuses OFF, HEATING and COOLING.
        /// The -1 written for an unknown status has no graphic.
        /// </summary>
        protected void CreateUpdateHvacStatusFeature(HsDevice dev, bool forceUpdate)
        {
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == "hvac_status");
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature("hvac_status", "HVAC Status");
            else
                fRef = currentFeature.Ref;

            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);

                var sG = new StatusGraphic("images/HomeSeer/status/idle.png",
                                                                0, "Idle");
                _hs.AddStatusGraphicToFeature(fRef, sG);
                sG = new StatusGraphic("images/HomeSeer/status/heating.png",
                                                                1, "Heating");
                _hs.AddStatusGraphicToFeature(fRef, sG);
                sG = new StatusGraphic("images/HomeSeer/status/cooling.png",
                                                                2, "Cooling");
                _hs.AddStatusGraphicToFeature(fRef, sG);

                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatStatus, (int)EThermostatStatusFeatureSubType.OperatingState);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            _hvacStatusFeatureRef = fRef;
        }

        /// <summary>
        /// Eco Mode feature with Off (0) and Manual (1) buttons, each added only when the device's
        /// eco trait lists that mode. The values match the OFF and MANUAL_ECO mapping used in
        /// UpdateFeatureValues and ControlDevices.
        /// </summary>
        protected void CreateUpdateEcoModeFeature(HsDevice dev, bool forceUpdate)
        {
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == "eco_mode");
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature("eco_mode", "Eco Mode");
            else
                fRef = currentFeature.Ref;

            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);

                // Default used when the trait or its availableModes entry is absent, in which case
                // both buttons are built.
                List<string> availableModes = new() { "MANUAL_ECO", "OFF" };
                if (_nestDevice.Traits.ContainsKey(THERMOSTAT_ECO_TRAIT))
                {
                    var thermostatEcoTrait = (JObject)_nestDevice.Traits[THERMOSTAT_ECO_TRAIT];
                    if (thermostatEcoTrait.ContainsKey("availableModes"))
                    {
                        availableModes = thermostatEcoTrait["availableModes"].ToObject<List<string>>();
                    }
                }
                if (availableModes.Contains("OFF"))
                {
                    var sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                    {
                        Label = "Off",
                        TargetValue = 0
                    };
                    _hs.AddStatusControlToFeature(fRef, sCtrl);
                    var sG = new StatusGraphic("images/HomeSeer/status/off.gif",
                                                                    0, "");
                    _hs.AddStatusGraphicToFeature(fRef, sG);
                }

                if (availableModes.Contains("MANUAL_ECO"))
                {
                    var sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                    {
                        Label = "Manual",
                        TargetValue = 1
                    };
                    _hs.AddStatusControlToFeature(fRef, sCtrl);
                    var sG = new StatusGraphic("images/HomeSeer/status/on.gif",
                                                                    1, "");
                    _hs.AddStatusGraphicToFeature(fRef, sG);
                }

                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatControl, (int)EThermostatControlFeatureSubType.Other);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            _ecoModeFeatureRef = fRef;
        }

        /// <summary>
        /// Creates or rebuilds one setpoint feature and returns its ref for the caller to store.
        /// isLowTarget picks the low (heat) or high (cool) type key, control use and subtype. The
        /// drop-down offers 9–32 °C or 50–90 °F. The - and + buttons send 1000 and 1001, which lie
        /// outside that range, so ControlDevices can tell them apart from a chosen temperature.
        /// </summary>
        protected int CreateUpdateTargetTemperatureFeature(HsDevice dev, bool forceUpdate, string featureName, bool isLowTarget)
        {
            // Features are told apart by the type key, not the display name, since heat-only and
            // cool-only thermostats both use the name Target Temperature.
            var currentFeature = dev.Features.Find(f => f.GetExtraData("type") == (isLowTarget ? "target_temp_low" : "target_temp_high"));
            int fRef = 0;
            if (currentFeature is null)
                fRef = CreateFeature((isLowTarget ? "target_temp_low" : "target_temp_high"), featureName);
            else
                fRef = currentFeature.Ref;
                
            var deviceVersion = fRef.GetDeviceVersion();
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly()!.GetName().Version) || forceUpdate)
            {
                bool celsius = _controller.UseCelsius;
                _hs.ClearStatusControlsByRef(fRef);
                _hs.ClearStatusGraphicsByRef(fRef);
                
                var targetRange = new ValueRange(celsius ? 9 : 50, (celsius ? 32 : 90))
                {
                    DecimalPlaces = 1,
                    Suffix = celsius ? " °C" : " °F"
                };
                // The location values put the drop-down first on the row and the - and + buttons
                // after it.
                var sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.ValueRangeDropDown)
                {
                    TargetRange = targetRange,
                    ControlUse = isLowTarget ? EControlUse.HeatSetPoint : EControlUse.CoolSetPoint,
                    Location = new HomeSeer.PluginSdk.Devices.Controls.ControlLocation(1, 1, 2)
                };
                _hs.AddStatusControlToFeature(fRef, sCtrl);
                // IsInvalidStatusTarget keeps 1000 and 1001 from being taken as a status value of
                // the feature; they act only as step commands.
                sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                {
                    TargetValue = 1000,
                    Label = "-",
                    ControlUse = EControlUse.Down,
                    IsInvalidStatusTarget = true,
                    Location = new HomeSeer.PluginSdk.Devices.Controls.ControlLocation(1, 3, 1)
                };
                _hs.AddStatusControlToFeature(fRef, sCtrl);
                sCtrl = new StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                {
                    TargetValue = 1001,
                    Label = "+",
                    ControlUse = EControlUse.Up,
                    IsInvalidStatusTarget = true,
                    Location = new HomeSeer.PluginSdk.Devices.Controls.ControlLocation(1, 4, 1)
                };
                _hs.AddStatusControlToFeature(fRef, sCtrl);

                // Four graphics cover the setpoint span in steps of about 10 °F, from just above
                // 50 °F (9 °C) to 90 °F (32 °C), each showing one decimal with the unit suffix.
                var sG = new StatusGraphic("images/HomeSeer/status/Thermometer-60.png", (celsius ? 9 : 50) + EPSILON, (celsius ? 16 : 60))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-70.png", (celsius ? 16 : 60) + EPSILON, (celsius ? 21 : 70))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-80.png", (celsius ? 21 : 70) + EPSILON, (celsius ? 27 : 80))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                sG = new StatusGraphic("images/HomeSeer/status/Thermometer-90.png", (celsius ? 27 : 80) + EPSILON, (celsius ? 32 : 90))
                {
                    TargetRange =
                    {
                        DecimalPlaces = 1,
                        Suffix = celsius ? " °C" : " °F"
                    }
                };
                _hs.AddStatusGraphicToFeature(fRef, sG);

                fRef.SetDeviceType(EApiType.Feature, (int)EFeatureType.ThermostatControl, isLowTarget ? (int)EThermostatControlFeatureSubType.HeatingSetPoint : (int)EThermostatControlFeatureSubType.CoolingSetPoint);
                fRef.SetDeviceVersion(Assembly.GetEntryAssembly()!.GetName().Version);
            }

            return fRef;
        }

        /// <summary>
        /// Reads the current mode from the stored _nestDevice rather than from an argument, so it
        /// reflects whatever device data the mapping holds. Returns UNKNOWN when the trait or its
        /// mode entry is missing. Enum.TryParse here is case-sensitive, and on failure it sets its
        /// out value to the enum default of 0. An unparsed string is therefore logged and the
        /// method returns OFF.
        /// </summary>
        private HVACMode GetCurrentHVACMode()
        {
            var currentMode = HVACMode.UNKNOWN;
            if (_nestDevice?.Traits?.ContainsKey(THERMOSTAT_MODE_TRAIT) == true)
            {
                var thermostatModeTrait = (JObject)_nestDevice.Traits![THERMOSTAT_MODE_TRAIT];
                if (thermostatModeTrait.ContainsKey("mode"))
                {
                    var modeString = (string)thermostatModeTrait["mode"];
                    if (!Enum.TryParse(modeString, out currentMode))
                    {
                        Logger.LogError(FullName + ": Unkown HVAC Mode " + modeString);
                    }
                }
            }
            return currentMode;
        }

        /// <summary>
        /// Returns the named Celsius value from a trait of the stored device, such as heatCelsius
        /// from the setpoint or eco trait. Returns null when the trait or key is absent, and
        /// callers then skip the update or leave that side unset.
        /// </summary>
        private double? GetCurrentSetpointCelsius(string trait, string key)
        {
            double? setpointCelsius = null;
            if (_nestDevice.Traits.ContainsKey(trait))
            {
                var thermostatSetpointTrait = (JObject)_nestDevice.Traits[trait];
                if (thermostatSetpointTrait.ContainsKey(key))
                {
                    setpointCelsius = (double)thermostatSetpointTrait[key];
                }
            }
            return setpointCelsius;
        }

        /// <summary>
        /// Update device features with latest SDM values
        /// </summary>
        /// <param name="nestDevice">SDM Nest Device</param>
        public override void UpdateFeatureValues(Google.Apis.SmartDeviceManagement.v1.Data.GoogleHomeEnterpriseSdmV1Device nestDevice)
        {
            // A null device is ignored. Otherwise the base update runs first, followed by one
            // block per feature whose ref is set and whose trait is present.
            if (nestDevice != null)
            {
                // Set only when the eco feature exists and reports MANUAL_ECO. It must be computed
                // before the setpoints because it decides which trait they are read from.
                bool ecoMode = false;
                base.UpdateFeatureValues(nestDevice);

                if (_ambientTemperatureFeatureRef > 0 && nestDevice.Traits.ContainsKey(TEMPERATURE_TRAIT))
                {
                    var temperatureTrait = (JObject)nestDevice.Traits[TEMPERATURE_TRAIT];
                    if (temperatureTrait.ContainsKey("ambientTemperatureCelsius"))
                    {
                        // SDM reports temperature in Celsius. In Fahrenheit mode it is converted
                        // with one decimal; for example, 21.5 °C becomes 70.7 °F.
                        var temperatureCelsius = (double)temperatureTrait["ambientTemperatureCelsius"];

                        // Convert to fahrenheit if needed
                        _hs.UpdateFeatureValueByRef(_ambientTemperatureFeatureRef,
                                _controller.UseCelsius ? temperatureCelsius :
                                temperatureCelsius.ConvertCtoF(1));
                    }
                }

                // Humidity percent is written unchanged, matching the feature's 0–100 graphic.
                if (_humidityFeatureRef > 0 && nestDevice.Traits.ContainsKey(HUMIDITY_TRAIT))
                {
                    var humidityTrait = (JObject)nestDevice.Traits[HUMIDITY_TRAIT];
                    if (humidityTrait.ContainsKey("ambientHumidityPercent"))
                    {
                        var humidityPercent = (double)humidityTrait["ambientHumidityPercent"];

                        _hs.UpdateFeatureValueByRef(_humidityFeatureRef, humidityPercent);
                    }
                }

                if (_fanFeatureRef > 0 && nestDevice.Traits.ContainsKey(FAN_TRAIT))
                {
                    var fanTrait = (JObject)nestDevice.Traits[FAN_TRAIT];
                    if (fanTrait.ContainsKey("timerMode"))
                    {
                        var fanTimerMode = (string)fanTrait["timerMode"];

                        // Any timer mode other than ON, including OFF, shows as 0.
                        _hs.UpdateFeatureValueByRef(_fanFeatureRef, fanTimerMode == "ON" ? 1 : 0);
                    }
                }

                if (_hvacModeFeatureRef > 0 && nestDevice.Traits.ContainsKey(THERMOSTAT_MODE_TRAIT))
                {
                    var currentMode = GetCurrentHVACMode();
                    // An UNKNOWN mode leaves the feature's last value in place.
                    if (currentMode != HVACMode.UNKNOWN)
                    {
                        _hs.UpdateFeatureValueByRef(_hvacModeFeatureRef, (double)currentMode);
                    }
                }

                if (_hvacStatusFeatureRef > 0 && nestDevice.Traits.ContainsKey(THERMOSTAT_HVAC_TRAIT))
                {
                    var thermostatHvacTrait = (JObject)nestDevice.Traits[THERMOSTAT_HVAC_TRAIT];
                    if (thermostatHvacTrait.ContainsKey("status"))
                    {
                        var hvacStatus = (string)thermostatHvacTrait["status"];

                        // An unrecognised status is logged and written as -1, which has no graphic
                        // in the HVAC Status feature.
                        double fVal = -1;
                        switch (hvacStatus)
                        {
                            case "OFF":
                                fVal = 0;
                                break;
                            case "HEATING":
                                fVal = 1;
                                break;
                            case "COOLING":
                                fVal = 2;
                                break;
                            default:
                                Logger.LogError(FullName + ": Unkown HVAC Status " + hvacStatus);
                                break;
                        }

                        _hs.UpdateFeatureValueByRef(_hvacStatusFeatureRef, fVal);
                    }
                }

                if (_ecoModeFeatureRef > 0 && nestDevice.Traits.ContainsKey(THERMOSTAT_ECO_TRAIT))
                {
                    var thermostatEcoTrait = (JObject)nestDevice.Traits[THERMOSTAT_ECO_TRAIT];
                    if (thermostatEcoTrait.ContainsKey("mode"))
                    {
                        var ecoModeString = (string)thermostatEcoTrait["mode"];
                        // As with HVAC status, an unknown eco mode is logged and written as -1.
                        double fVal = -1;
                        switch (ecoModeString)
                        {
                            case "OFF":
                                fVal = 0;
                                break;
                            case "MANUAL_ECO":
                                fVal = 1;
                                ecoMode = true;
                                break;
                            default:
                                Logger.LogError(FullName + ": Unkown Eco Mode " + ecoModeString);
                                break;
                        }

                        _hs.UpdateFeatureValueByRef(_ecoModeFeatureRef, fVal);
                    }
                }

                if (_targetTempLowFeatureRef > 0)
                {
                    // In manual eco the thermostat's eco trait supplies heatCelsius and
                    // coolCelsius, so the features show the eco limits instead of the normal
                    // setpoints. A missing key leaves the feature unchanged.
                    var trait = ecoMode ? THERMOSTAT_ECO_TRAIT : THERMOSTAT_TEMPERATURE_SETPOINT_TRAIT;
                    var setpointCelsius = GetCurrentSetpointCelsius(trait, "heatCelsius");
                    if (setpointCelsius.HasValue)
                    {
                        _hs.UpdateFeatureValueByRef(_targetTempLowFeatureRef,
                                _controller.UseCelsius ? setpointCelsius.Value :
                                setpointCelsius.Value.ConvertCtoF(1));
                    }
                }

                if (_targetTempHighFeatureRef > 0)
                {
                    var trait = ecoMode ? THERMOSTAT_ECO_TRAIT : THERMOSTAT_TEMPERATURE_SETPOINT_TRAIT;
                    var setpointCelsius = GetCurrentSetpointCelsius(trait, "coolCelsius");
                    if (setpointCelsius.HasValue)
                    {
                        _hs.UpdateFeatureValueByRef(_targetTempHighFeatureRef,
                                _controller.UseCelsius ? setpointCelsius.Value :
                                setpointCelsius.Value.ConvertCtoF(1));
                    }
                }
            }
        }

        /// <summary>
        /// Runs the batch on a thread-pool task so the caller returns at once; the outer catch logs
        /// anything thrown, since nothing awaits the task. Fan, HVAC mode and eco events send their
        /// commands immediately in event order. Setpoint events only record the requested value,
        /// and one setpoint command is sent after the loop. If any command went out, polling is
        /// sped up so the new state shows soon.
        /// </summary>
        public override void ControlDevices(List<ControlEvent> controlEvents)
        {
            Task.Run(() =>
            {
                try
                {
                    var highFreqPolling = false;
                    // Milliseconds until the early poll; raised to 1 000 when the fan is turned
                    // on.
                    var delay = 50;

                    // Requested setpoints in Celsius, plus the text logged for them in the user's
                    // unit. Null means no event asked to change that side.
                    double? targetTempLowCelsius = null;
                    string? targetTempLowDisplay = "";

                    double? targetTempHighCelsius = null;
                    string? targetTempHighDisplay = "";

                    bool tempChange = false;

                    // First execute device commands
                    foreach (var controlEvent in controlEvents)
                    {
                        // Each event has its own try block, so a failing command is logged and the
                        // rest of the batch still runs.
                        try
                        {
                            if (controlEvent.TargetRef == _fanFeatureRef)
                            {
                                // Only 0 and 1 map to the fan timer modes OFF and ON; other values
                                // are logged and ignored.
                                if (controlEvent.ControlValue == 0 || controlEvent.ControlValue == 1)
                                {
                                    var param = new Dictionary<string, object>
                                    {
                                        { "timerMode", controlEvent.ControlValue == 1 ? "ON" : "OFF" }
                                    };
                                    string action = "Turning Fan " + (controlEvent.ControlValue == 1 ? "On" : "Off");
                                    Logger.LogInfo(FullName + ": " + action);
                                    _controller.ExecuteDeviceCommand(Id, "sdm.devices.commands.Fan.SetTimer", param);
                                    highFreqPolling = true;

                                    if (controlEvent.ControlValue == 1)
                                        delay = 1_000;
                                }
                                else
                                {
                                    Logger.LogError($"Unsupported control value {controlEvent.ControlValue} for fan feature {_fanFeatureRef}");
                                }
                            }
                            else if (controlEvent.TargetRef == _hvacModeFeatureRef)
                            {
                                // Values defined in HVACMode are sent by enum name; for example, 3
                                // becomes HEATCOOL. Any other integer is logged and ignored. The
                                // int cast truncates the value first, so 2.7 is treated as 2.
                                if (Enum.IsDefined(typeof(HVACMode), (int)controlEvent.ControlValue))
                                {
                                    var hvacMode = (HVACMode)(int)controlEvent.ControlValue;
                                    var param = new Dictionary<string, object>
                                    {
                                        { "mode", hvacMode.ToString() }
                                    };
                                    Logger.LogInfo($"{FullName}: Setting HVAC Mode to {hvacMode}");
                                    _controller.ExecuteDeviceCommand(Id, "sdm.devices.commands.ThermostatMode.SetMode", param);
                                    highFreqPolling = true;
                                }
                                else
                                {
                                    Logger.LogError($"{FullName}: Unsupported control value {controlEvent.ControlValue} for HVAC Mode feature {_hvacModeFeatureRef}");
                                }
                            }
                            else if (controlEvent.TargetRef == _ecoModeFeatureRef)
                            {
                                string ecoMode = "";
                                // Maps 0 to OFF and 1 to MANUAL_ECO. Any other value leaves the
                                // string empty, so no command is sent.
                                switch (controlEvent.ControlValue)
                                {
                                    case 0:
                                        ecoMode = "OFF";
                                        break;
                                    case 1:
                                        ecoMode = "MANUAL_ECO";
                                        break;
                                    default:
                                        Logger.LogError($"{FullName}: Unsupported control value {controlEvent.ControlValue} for Eco Mode feature {_ecoModeFeatureRef}");
                                        break;
                                }
                                if (!string.IsNullOrEmpty(ecoMode))
                                {
                                    var param = new Dictionary<string, object>
                                    {
                                        { "mode", ecoMode }
                                    };
                                    Logger.LogInfo(FullName + ": Setting Eco Mode to " + ecoMode);
                                    _controller.ExecuteDeviceCommand(Id, "sdm.devices.commands.ThermostatEco.SetMode", param);
                                    highFreqPolling = true;
                                }
                            }
                            else if (controlEvent.TargetRef == _targetTempLowFeatureRef)
                            {
                                // 1000 and 1001 are the - and + buttons, which step 0.5 °C or 1 °F
                                // from the feature's current value. For example, in Fahrenheit
                                // with the feature at 68, + gives 69 °F. That is sent as (69 − 32)
                                // × 5 / 9, about 20.56 °C, while the log shows 69°F.
                                if (controlEvent.ControlValue == 1000 || controlEvent.ControlValue == 1001)
                                {
                                    var feature = _hs.GetFeatureByRef(controlEvent.TargetRef);
                                    double change = _controller.UseCelsius ? 0.5 : 1;
                                    if (controlEvent.ControlValue == 1000)
                                        change = -change;
                                    targetTempLowCelsius = _controller.UseCelsius ? feature.Value + change :
                                                           (feature.Value + change).ConvertFtoC(2);
                                    targetTempLowDisplay = _controller.UseCelsius ? $"{targetTempLowCelsius}°C" :
                                                           $"{feature.Value + change}°F";
                                }
                                else
                                {
                                    // A value chosen from the drop-down is taken as is in Celsius
                                    // mode or converted from Fahrenheit. A later event for the
                                    // same feature in the batch overwrites an earlier one.
                                    targetTempLowCelsius = _controller.UseCelsius ? controlEvent.ControlValue :
                                                           controlEvent.ControlValue.ConvertFtoC(2);
                                    targetTempLowDisplay = _controller.UseCelsius ? $"{targetTempLowCelsius}°C" :
                                                           $"{controlEvent.ControlValue}°F";
                                }
                                // Marks that a setpoint command is due after the loop, so low and
                                // high changes in one batch can go out together as one SetRange.
                                tempChange = true;
                            }
                            else if (controlEvent.TargetRef == _targetTempHighFeatureRef)
                            {
                                // Same handling as the low setpoint, for the high side.
                                if (controlEvent.ControlValue == 1000 || controlEvent.ControlValue == 1001)
                                {
                                    var feature = _hs.GetFeatureByRef(controlEvent.TargetRef);
                                    double change = _controller.UseCelsius ? 0.5 : 1;
                                    if (controlEvent.ControlValue == 1000)
                                        change = -change;
                                    targetTempHighCelsius = _controller.UseCelsius ? feature.Value + change :
                                                           (feature.Value + change).ConvertFtoC(2);
                                    targetTempHighDisplay = _controller.UseCelsius ? $"{targetTempHighCelsius}°C" :
                                                           $"{feature.Value + change}°F";
                                }
                                else
                                {
                                    targetTempHighCelsius = _controller.UseCelsius ? controlEvent.ControlValue :
                                                           controlEvent.ControlValue.ConvertFtoC(2);
                                    targetTempHighDisplay = _controller.UseCelsius ? $"{targetTempHighCelsius}°C" :
                                                           $"{controlEvent.ControlValue}°F";
                                }
                                tempChange = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogError(FullName + ": " + ex.Message);
                            Logger.LogTrace($"{FullName}: {ex}");
                        }
                    }

                    // Then change target temperatures
                    if (tempChange)
                    {
                        // Setpoint commands are spaced at least two seconds apart. A change inside
                        // that window is dropped with a warning, not queued.
                        if (DateTime.Now.Subtract(_lastTargetTempChange) < TimeSpan.FromSeconds(2))
                        {
                            Logger.LogWarning( $"{FullName}:A minimum delay of 2 seconds is needed between two target temperature changes");
                        }
                        else
                        {
                            var currentMode = GetCurrentHVACMode();

                            var param = new Dictionary<string, object>();
                            string command = string.Empty;

                            // In HEAT only the low setpoint can be sent, as SetHeat with
                            // heatCelsius; a requested high setpoint is reported and dropped.
                            if (currentMode == HVACMode.HEAT)
                            {
                                if (targetTempLowCelsius is not null)
                                {
                                    command = "SetHeat";
                                    param.Add("heatCelsius", (double)targetTempLowCelsius);
                                    Logger.LogInfo(FullName + ": Setting Target Temperature Low to " + targetTempLowDisplay);
                                }
                                if (targetTempHighCelsius is not null)
                                {
                                    Logger.LogWarning(FullName + ": Cannot set Target Temperature High while thermostat is in Heat mode.");
                                }
                            }
                            else if (currentMode == HVACMode.COOL)
                            {
                                // COOL mirrors HEAT: only the high setpoint goes out, as SetCool
                                // with coolCelsius.
                                if (targetTempHighCelsius is not null)
                                {
                                    command = "SetCool";
                                    param.Add("coolCelsius", (double)targetTempHighCelsius);
                                    Logger.LogInfo(FullName + ": Setting Target Temperature High to " + targetTempHighDisplay);
                                }
                                if (targetTempLowCelsius is not null)
                                {
                                    Logger.LogWarning(FullName + ": Cannot set Target Temperature Low while thermostat is in Cool mode.");
                                }
                            }
                            else if (currentMode == HVACMode.HEATCOOL)
                            {
                                // SetRange needs both limits, so a side that was not requested is
                                // filled from the device's current setpoint trait. For example, a
                                // new low of 20 °C with a current cool setpoint of 24 °C sends
                                // heat 20 and cool 24. A new low of 25 °C would fail the check
                                // below.
                                command = "SetRange";
                                double? high;
                                if (targetTempHighCelsius is not null)
                                {
                                    high = targetTempHighCelsius;
                                    Logger.LogInfo(FullName + ": Setting Target Temperature High to " + targetTempHighDisplay);
                                }
                                else
                                {
                                    high = GetCurrentSetpointCelsius(THERMOSTAT_TEMPERATURE_SETPOINT_TRAIT, "coolCelsius");
                                }

                                double? low;
                                if (targetTempLowCelsius is not null)
                                {
                                    low = targetTempLowCelsius;
                                    Logger.LogInfo(FullName + ": Setting Target Temperature Low to " + targetTempLowDisplay);
                                }
                                else
                                {
                                    low = GetCurrentSetpointCelsius(THERMOSTAT_TEMPERATURE_SETPOINT_TRAIT, "heatCelsius");
                                }

                                // If either limit is null, the lifted comparison is false, so the
                                // warning is logged and param stays empty; the check below then
                                // skips sending.
                                if (high >= low)
                                {
                                    param.Add("coolCelsius", high);
                                    param.Add("heatCelsius", low);
                                }
                                else
                                {
                                    Logger.LogWarning(FullName + ": Target Temperature High must be greater than Target Temperature Low");
                                }
                            }
                            else
                            {
                                // Reached for OFF and UNKNOWN, including a mode string that failed
                                // to parse and was returned as OFF.
                                Logger.LogWarning(FullName + ": Cannot set Target Temperature while thermostat is in Off mode.");
                            }

                            // Requires both a command name and parameters. This filters out the
                            // HEATCOOL case where the range check failed and any mode where the
                            // requested side was not allowed.
                            if (!string.IsNullOrEmpty(command) && param.Count > 0)
                            {
                                // The throttle time is recorded only when a command is actually
                                // sent, so dropped requests do not delay the next one.
                                _lastTargetTempChange = DateTime.Now;
                                _controller.ExecuteDeviceCommand(Id, $"sdm.devices.commands.ThermostatTemperatureSetpoint.{command}", param);
                                highFreqPolling = true;
                            }
                        }
                    }

                    if (highFreqPolling)
                    {
                        // After any sent command, the controller is asked for faster polling (12
                        // 000) and for a poll after delay ms, so the features pick up the
                        // thermostat's new state soon.
                        _controller.SetHighFrequencyPolling(12_000);
                        _controller.PollInXMs(delay);
                    }
                }
                catch (Exception ex)
                {
                    // Catches failures outside the per-event handling, such as in the setpoint
                    // step, which would otherwise be lost inside the unobserved task.
                    Logger.LogError(FullName + ": " + ex.Message);
                    Logger.LogTrace($"{FullName}: {ex}");
                }
            });
        }
        #endregion
    }
}
