/*
 * Connects one LIFX bulb to one HomeSeer device. It persists the bulb's label, host, port, product
 * id and polling interval in the DEVICES section of the plugin INI file, keyed by MAC address.
 * CreateUpdateHsDevice finds or creates the HomeSeer root device and its features. ControlDevice
 * turns HomeSeer control events into LIFX client calls. A one-shot timer drives Poll, which reads
 * the bulb's state back into the feature values. The product looked up from the bulb or the INI
 * decides whether the color and infrared features exist at all.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Timers;

using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Logging;
using HomeSeer.Jui.Views;
using HomeSeer.Jui.Types;

using LifxNet;
using LifxNet.Products;

namespace HSPI_LIFX
{
    /// <summary>
    /// Each instance tracks one bulb. The feature ref fields stay 0 until CreateUpdateHsDevice has
    /// run, and both ControlDevice and UpdateLightState rely on those refs to route values.
    /// </summary>
    public class DeviceMapping
    {
        /// <summary>
        /// Both statics are set once when the type is first used, so the Controller singleton and
        /// its HS connection must already exist by then.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        private static IHsController _hs = _controller.HS;
        /// <summary>
        /// These extra-data keys tag the root device and every feature with the bulb MAC and a type
        /// string, which is how existing devices and features are found again.
        /// </summary>
        public const string ExtraDataMacAddressKey = "mac_address";
        public const string ExtraDataTypeKey = "type";

        private const string ImagesStatusDir = "images/HomeSeer/status/";

        /// <summary>
        /// The suffixes are constants rather than instance properties only so the static loader,
        /// which has no instance yet, can build the same keys from a bare MAC string.
        /// </summary>
        private const string HostKeySuffix = "###host";
        private const string PortKeySuffix = "###port";
        private const string ProductIdKeySuffix = "###productid";

        /// <summary>
        /// Every per-bulb INI key is the MAC, then "###", then a field name; for example
        /// "aa:bb:cc:dd:ee:ff###host". The loader recovers the MAC by cutting at the first "###".
        /// </summary>
        private string LabelKey { get { return MacAddress + "###label"; } }
        private string HostKey { get { return MacAddress + HostKeySuffix; } }
        private string PortKey { get { return MacAddress + PortKeySuffix; } }
        private string ProductIdKey { get { return MacAddress + ProductIdKeySuffix; } }
        private string PollingIntervalKey { get { return MacAddress + "###pollinginterval"; } }

        /// <summary>
        /// This is 0 until CreateUpdateHsDevice finds or creates the root device; DeleteHsDevice
        /// and CreateFeature depend on it being set.
        /// </summary>
        public int HsDeviceRef { get; private set; }

        /// <summary>
        /// The same id names the input on the config page and is matched again in
        /// OnJuiConfigPageChange, so the two must stay equal.
        /// </summary>
        private const string PollingIntervalId = "pollinginterval";

        #region Status Feature
        private const string StatusFeatureType = "status";
        private const string StatusFeatureName = "Status";
        /// <summary>
        /// Each feature ref field is 0 until its feature is found or created; a ref of 0 makes
        /// UpdateLightState skip that feature.
        /// </summary>
        private int _hsFeatureRefStatus = 0;
        #endregion

        #region Color Control Feature
        private const string ColorControlFeatureType = "colorcontrol";
        private const string ColorControlFeatureName = "Color Control";
        private int _hsFeatureRefColorControl = 0;
        #endregion

        #region Hue Feature
        private const string HueFeatureType = "hue";
        private const string HueFeatureName = "Hue";
        private int _hsFeatureRefHue = 0;
        #endregion

        #region Saturation Feature
        private const string SaturationFeatureType = "saturation";
        private const string SaturationFeatureName = "Saturation";
        private int _hsFeatureRefSaturation = 0;
        #endregion

        #region Brightness Feature
        //NOTE: LIFX refers to dimming as brightness, the LIFX API uses hue, saturation and brightness. The default setting will cause brightness to display as "DIM"
        private const string BrightnessFeatureType = "brightness";
        private const string BrightnessFeatureName = "Brightness";
        private int _hsFeatureRefBrightness = 0;
        #endregion

        #region Color Temperature Feature
        private const string ColorTemperatureFeatureType = "colortemperature";
        private const string ColorTemperatureFeatureName = "Color Temperature";
        private int _hsFeatureRefColorTemperature = 0;
        #endregion

        #region Infrared Feature
        private const string InfraredFeatureType = "infrared";
        private const string InfraredFeatureName = "Infrared Level";
        private int _hsFeatureRefInfrared = 0;
        #endregion

        #region Transition Time
        /// <summary>
        /// This transition is used for both the HSBK and the RGB SetColorAsync calls in
        /// ControlDevice.
        /// </summary>
        private const int DefaultTransitionTimeMs = 100;
        #endregion

        #region Polling
        /// <summary>
        /// The timer is one-shot (AutoReset false) and is re-armed after every poll. StopPolling
        /// nulls it so that a callback from an old timer can tell it has been replaced.
        /// </summary>
        private System.Timers.Timer _pollTimer;
        /// <summary>
        /// The interval is in seconds: 30 by default, overwritten from the INI or the config page,
        /// and 0 disables scheduled polling.
        /// </summary>
        private int _pollInterval;
        #endregion

        #region LIFX bulb states
        /// <summary>
        /// Host, Port, MacAddress and therefore every INI key are read through this object, so
        /// replacing it changes what they return.
        /// </summary>
        private LightBulb _lifxDevice;
        public string Label { get; private set; }
        public string Host { get { return _lifxDevice.HostName; } }
        public uint Port { get { return _lifxDevice.Port; } }
        public string MacAddress { get { return _lifxDevice.MacAddressName; } }

        /// <summary>
        /// This stays null until Init or ReadFromIni resolves it, and while it is null the color
        /// and infrared features are not created.
        /// </summary>
        private LifxNet.Products.Product _lifxProduct;
        public string ProductName { get {return _lifxProduct?.Name ?? "Unknown"; } }

        /// <summary>
        /// This holds the last state returned by a successful poll and is null before one.
        /// ControlDevice takes its unchanged HSBK components from it.
        /// </summary>
        private LightStateResponse _state;
        #endregion

        /// <summary>
        /// The constructor only stores the bulb. The label, product and INI values come later from
        /// ReadFromIni or Init.
        /// </summary>
        public DeviceMapping(LightBulb lifxDevice)
        {
            _lifxDevice = lifxDevice;
            HsDeviceRef = 0;
            _pollInterval = 30;
        }

        /// <summary>
        /// This swaps the bulb object behind Host, Port, MacAddress and every client call; the INI
        /// keys follow the new object's MAC.
        /// </summary>
        public void UpdateDevice(LightBulb lifxDevice)
        {
            _lifxDevice = lifxDevice;
        }

        /// <summary>
        /// IsSupported is constant true, so the guard in CreateUpdateHsDevice never stops it.
        /// </summary>
        public bool IsSupported { get { return true; } }

        /// <summary>
        /// Polling stops first so no timer callback writes feature values while the HomeSeer device
        /// and INI entries are being removed.
        /// </summary>
        public void Delete()
        {
            StopPolling();
            DeleteHsDevice();
            DeleteFromIni();
        }

        /// <summary>
        /// This writes empty strings over all five per-bulb keys, including the polling interval
        /// that SaveToIni does not write.
        /// </summary>
        public void DeleteFromIni()
        {
            _hs.SaveINISetting("DEVICES", LabelKey, "", _controller.IniFile);
            _hs.SaveINISetting("DEVICES", HostKey, "", _controller.IniFile);
            _hs.SaveINISetting("DEVICES", PortKey, "", _controller.IniFile);
            _hs.SaveINISetting("DEVICES", ProductIdKey, "", _controller.IniFile);
            _hs.SaveINISetting("DEVICES", PollingIntervalKey, "", _controller.IniFile);
        }

        /// <summary>
        /// The polling interval is not saved here; OnJuiConfigPageChange saves it. When no product
        /// is known the product id is stored as 0.
        /// </summary>
        public void SaveToIni()
        {
            _hs.SaveINISetting("DEVICES", LabelKey, Label, _controller.IniFile);
            _hs.SaveINISetting("DEVICES", HostKey, Host, _controller.IniFile);
            _hs.SaveINISetting("DEVICES", PortKey, Port.ToString(), _controller.IniFile);
            _hs.SaveINISetting("DEVICES", ProductIdKey, (_lifxProduct?.Id ?? 0).ToString(), _controller.IniFile);
        }

        /// <summary>
        /// This reads back what SaveToIni and OnJuiConfigPageChange stored. Host and port are not
        /// read here because the static loader already used them to build the LightBulb.
        /// </summary>
        private void ReadFromIni()
        {
            Label = _hs.GetINISetting("DEVICES", LabelKey, "", _controller.IniFile);
            // A missing product id defaults to "0". A non-numeric value throws, and the loader's
            // per-device catch handles it.
            var productId = Convert.ToUInt32(_controller.HS.GetINISetting("DEVICES", ProductIdKey, "0", _controller.IniFile));
            // The vendor argument is fixed at 1 here, whereas Init passes the vendor the bulb
            // reports.
            _lifxProduct = LifxNet.Products.ProductList.GetProduct(1, productId);
            // A missing interval defaults to "30" seconds, which matches the constructor's
            // default.
            _pollInterval = Convert.ToInt32(_controller.HS.GetINISetting("DEVICES", PollingIntervalKey, "30", _controller.IniFile));
        }

        /// <summary>
        /// This rebuilds mappings for bulbs saved earlier, without network discovery. It first
        /// collects the distinct MACs from the DEVICES key names, then builds a LightBulb from each
        /// saved host and port, reloads the saved fields and ensures the HomeSeer device exists,
        /// which also starts polling.
        /// </summary>
        public static List<DeviceMapping> CreateExisitngLifxDevices()
        {
            var deviceMappings = new List<DeviceMapping>();
            var iniDevices = _hs.GetIniSection("DEVICES", _controller.IniFile);

            var iniDevicesList = new List<string>();
            foreach (var key in iniDevices.Keys)
            {
                // Every non-empty key must contain "###"; the Substring runs outside the
                // per-device try.
                if (key.Length == 0)
                    continue;
                var macAddress = key.Substring(0, key.IndexOf("###"));
                // Each bulb has up to five keys, so the MAC is added only once.
                if (!iniDevicesList.Contains(macAddress))
                    iniDevicesList.Add(macAddress);
            }

            foreach (var macAddress in iniDevicesList)
            {
                // Each MAC is handled in its own try, so one bad entry is logged and skipped while
                // the rest still load.
                try
                {
                    var host = _hs.GetINISetting("DEVICES", macAddress + HostKeySuffix, "", _controller.IniFile);
                    var port = Convert.ToUInt32(_hs.GetINISetting("DEVICES", macAddress + PortKeySuffix, "0", _controller.IniFile));
                    // The address buffer has 8 bytes: a six-group MAC such as "aa:bb:cc:dd:ee:ff"
                    // fills bytes 0–5 and leaves bytes 6–7 zero. More than 8 groups, or a group
                    // that is not hex, throws and is caught below.
                    var address = new byte[8];
                    var i = 0;
                    foreach (var b in macAddress.Split(new[] { ':' }))
                    {
                        address[i] = Convert.ToByte(b, 16);
                        i++;
                    }
                    var lifxDevice = new LightBulb(host, address, 1, port);
                    var deviceMapping = new DeviceMapping(lifxDevice);
                    // ReadFromIni must run before CreateUpdateHsDevice, because the device name
                    // falls back to Label and the optional features depend on _lifxProduct.
                    deviceMapping.ReadFromIni();
                    deviceMapping.CreateUpdateHsDevice(false);
                    deviceMappings.Add(deviceMapping);
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.ToString());
                }
            }
            return deviceMappings;
        }

        /// <summary>
        /// Init queries the live bulb for its version and label. Each query has its own try, so a
        /// failed version lookup still lets the label be read, and a failure leaves the previous
        /// value in place.
        /// </summary>
        public async Task Init()
        {
            try
            {
                var versionMsg = await _controller.Client.GetDeviceVersionAsync(_lifxDevice);
                // The product is replaced only when both vendor and product ids are non-zero, so
                // an empty reply keeps a product loaded from the INI.
                if (versionMsg != null && versionMsg.Product > 0 && versionMsg.Vendor > 0)
                {
                    _lifxProduct = LifxNet.Products.ProductList.GetProduct(versionMsg.Vendor, versionMsg.Product);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }

            try
            {
                var label = await _controller.Client.GetDeviceLabelAsync(_lifxDevice);
                // A blank label is ignored so that the name saved earlier is kept.
                if (!string.IsNullOrWhiteSpace(label))
                {
                    Label = label;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
        }

        /// <summary>
        /// The root device is looked up among this plugin's devices by the MAC in its extra data,
        /// and created if absent. Its features are then reconciled and polling is restarted with an
        /// immediate poll. forceUpdate rebuilds feature controls and graphics even when they
        /// already carry a version.
        /// </summary>
        public void CreateUpdateHsDevice(bool forceUpdate)
        {
            if (!IsSupported)
                return;

            var deviceRefList = _hs.GetRefsByInterface("LIFX", true);
            // Find on a list of ints returns 0 when no element matches, which is the "not found"
            // signal tested next.
            HsDeviceRef = deviceRefList.Find(r => Utils.GetExtraData(r, ExtraDataMacAddressKey) == MacAddress);
            if (HsDeviceRef == 0)
            {
                var extraData = new PlugExtraData();
                extraData.AddNamed(ExtraDataMacAddressKey, MacAddress);
                extraData.AddNamed(ExtraDataTypeKey, "root");
                extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());
                // The name falls back from Label to the product name to the MAC, so a device gets
                // a name even before Init has read a label.
                var name = !string.IsNullOrWhiteSpace(Label) ? Label : (_lifxProduct?.Name ?? MacAddress);
                var deviceData = DeviceFactory.CreateDevice("LIFX")
                    .WithName(name)
                    .AsType(EDeviceType.Light, 0)
                    .WithExtraData(extraData)
                    .PrepareForHs();
                HsDeviceRef = _hs.CreateDevice(deviceData);
                Logger.LogInfo("Created HS Device {0} for {1}", HsDeviceRef, name);
            }
            // HsDeviceRef is set at this point on both paths, which CreateFeature needs as the
            // parent ref.
            CreateUpdateHsFeatures(forceUpdate);

            //create device is not followed by Init()
            RestartPolling(true);
        }

        /// <summary>
        /// This loads the device with its features once and hands it to each per-feature method.
        /// Status, brightness and color temperature are always present; color control, hue and
        /// saturation only when the product reports color; infrared only when it reports infrared.
        /// When the product is unknown, those optional features are not created.
        /// </summary>
        private void CreateUpdateHsFeatures(bool forceUpdate)
        {
            var hsDevice = _hs.GetDeviceWithFeaturesByRef(HsDeviceRef);
            if (hsDevice == null)
            {
                Logger.LogError($"Cannot load device #{HsDeviceRef}");
                return;
            }

            CreateUpdateStatusFeature(hsDevice, forceUpdate);
            CreateUpdateBrightnessFeature(hsDevice, forceUpdate);
            CreateUpdateColorTemperatureFeature(hsDevice, forceUpdate);
            if (_lifxProduct?.Features?.Color == true)
            {
                CreateUpdateColorControlFeature(hsDevice, forceUpdate);
                CreateUpdateHueFeature(hsDevice, forceUpdate);
                CreateUpdateSaturationFeature(hsDevice, forceUpdate);
            }
            if (_lifxProduct?.Features?.Infrared == true)
            {
                CreateUpdateInfraredFeature(hsDevice, forceUpdate);
            }
        }

        /// <summary>
        /// Every CreateUpdate*Feature method follows the same pattern: locate the feature by its
        /// type tag, create it if missing, and store its ref. Controls and graphics are rebuilt
        /// only when the feature has no stored version or forceUpdate is set, and the version is
        /// then stamped so later runs skip the rebuild.
        /// </summary>
        private void CreateUpdateStatusFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == StatusFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefStatus = CreateFeature(StatusFeatureType, StatusFeatureName);
            }
            else
            {
                _hsFeatureRefStatus = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefStatus) == null || forceUpdate)
            {
                // The existing controls and graphics are cleared first so that a forced rebuild
                // replaces them instead of adding duplicates.
                _hs.ClearStatusControlsByRef(_hsFeatureRefStatus);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefStatus);

                // Off and On buttons send 0 and 1; ControlDevice accepts only those two values for
                // this feature.
                var ctl = new StatusControl(EControlType.Button);
                ctl.Label = "Off";
                ctl.TargetValue = 0;
                ctl.ControlUse = EControlUse.Off;
                _hs.AddStatusControlToFeature(_hsFeatureRefStatus, ctl);
                ctl = new StatusControl(EControlType.Button);
                ctl.Label = "On";
                ctl.TargetValue = 1;
                ctl.ControlUse = EControlUse.On;
                _hs.AddStatusControlToFeature(_hsFeatureRefStatus, ctl);

                // The value -1 is what Poll writes when the bulb times out, so this graphic shows
                // it as Offline.
                var graphic = new StatusGraphic(ImagesStatusDir + "alarm.png", -1, "Offline");
                _hs.AddStatusGraphicToFeature(_hsFeatureRefStatus, graphic);
                graphic = new StatusGraphic(ImagesStatusDir + "off.gif", 0, "Off");
                _hs.AddStatusGraphicToFeature(_hsFeatureRefStatus, graphic);
                graphic = new StatusGraphic(ImagesStatusDir + "on.gif", 1, "On");
                _hs.AddStatusGraphicToFeature(_hsFeatureRefStatus, graphic);

                Utils.SetDeviceType(_hsFeatureRefStatus, EApiType.Feature, 0, 0);
                // Stamping the running assembly version is what lets the version check above skip
                // the rebuild on later calls.
                Utils.SetDeviceVersion(_hsFeatureRefStatus, Assembly.GetEntryAssembly().GetName().Version);
            }
        }


        /// <summary>
        /// This is a single color-picker control. ControlDevice reads its ControlString as six hex
        /// digits for red, green and blue.
        /// </summary>
        private void CreateUpdateColorControlFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == ColorControlFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefColorControl = CreateFeature(ColorControlFeatureType, ColorControlFeatureName);
            }
            else
            {
                _hsFeatureRefColorControl = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefColorControl) == null || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(_hsFeatureRefColorControl);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefColorControl);

                var ctl = new StatusControl(EControlType.ColorPicker);
                ctl.ControlUse = EControlUse.ColorControl;
                _controller.HS.AddStatusControlToFeature(_hsFeatureRefColorControl, ctl);

                var graphic = new StatusGraphic(ImagesStatusDir + "custom-color.png", 0, "");
                _hs.AddStatusGraphicToFeature(_hsFeatureRefColorControl, graphic);
                Utils.SetDeviceType(_hsFeatureRefColorControl, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(_hsFeatureRefColorControl, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        /// <summary>
        /// The slider is tagged Dim, so it runs 0–100 %. ControlDevice scales its value to the
        /// bulb's 0–65535 brightness, and UpdateLightState scales it back.
        /// </summary>
        private void CreateUpdateBrightnessFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == BrightnessFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefBrightness = CreateFeature(BrightnessFeatureType, BrightnessFeatureName);
            }
            else
            {
                _hsFeatureRefBrightness = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefBrightness) == null || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(_hsFeatureRefBrightness);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefBrightness);

                var range = new ValueRange(0, 100);
                range.DecimalPlaces = 0;
                range.Suffix = "%";
                var ctl = new StatusControl(EControlType.ValueRangeSlider);
                ctl.TargetRange = range;
                ctl.ControlUse = EControlUse.Dim;
                _hs.AddStatusControlToFeature(_hsFeatureRefBrightness, ctl);

                var graphic = new StatusGraphic(ImagesStatusDir + "luminance-100.png", range);
                _hs.AddStatusGraphicToFeature(_hsFeatureRefBrightness, graphic);
                Utils.SetDeviceType(_hsFeatureRefBrightness, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(_hsFeatureRefBrightness, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        /// <summary>
        /// The hue slider is shown in degrees, 0–360, and converted to and from the bulb's 0–65535
        /// hue in ControlDevice and UpdateLightState.
        /// </summary>
        private void CreateUpdateHueFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == HueFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefHue = CreateFeature(HueFeatureType, HueFeatureName);
            }
            else
            {
                _hsFeatureRefHue = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefHue) == null || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(_hsFeatureRefHue);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefHue);

                var range = new ValueRange(0, 360);
                range.DecimalPlaces = 0;
                range.Suffix = "°";
                var ctl = new StatusControl(EControlType.ValueRangeSlider);
                ctl.TargetRange = range;
                _hs.AddStatusControlToFeature(_hsFeatureRefHue, ctl);

                var graphic = new StatusGraphic(ImagesStatusDir + "custom-color.png", range);
                _hs.AddStatusGraphicToFeature(_hsFeatureRefHue, graphic);
                Utils.SetDeviceType(_hsFeatureRefHue, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(_hsFeatureRefHue, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        /// <summary>
        /// The saturation slider runs 0–100 % and maps to the bulb's 0–65535 saturation in both
        /// directions.
        /// </summary>
        private void CreateUpdateSaturationFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == SaturationFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefSaturation = CreateFeature(SaturationFeatureType, SaturationFeatureName);
            }
            else
            {
                _hsFeatureRefSaturation = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefSaturation) == null || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(_hsFeatureRefSaturation);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefSaturation);

                var range = new ValueRange(0, 100);
                range.DecimalPlaces = 0;
                range.Suffix = "%";
                var ctl = new StatusControl(EControlType.ValueRangeSlider);
                ctl.TargetRange = range;
                _hs.AddStatusControlToFeature(_hsFeatureRefSaturation, ctl);

                var graphic = new StatusGraphic(ImagesStatusDir + "custom-color.png", range);
                _hs.AddStatusGraphicToFeature(_hsFeatureRefSaturation, graphic);
                Utils.SetDeviceType(_hsFeatureRefSaturation, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(_hsFeatureRefSaturation, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        /// <summary>
        /// The color temperature slider runs from 2500 to 9000 K. Its value is sent as kelvin
        /// without scaling and written back unchanged from the polled state.
        /// </summary>
        private void CreateUpdateColorTemperatureFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == ColorTemperatureFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefColorTemperature = CreateFeature(ColorTemperatureFeatureType, ColorTemperatureFeatureName);
            }
            else
            {
                _hsFeatureRefColorTemperature = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefColorTemperature) == null || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(_hsFeatureRefColorTemperature);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefColorTemperature);

                var range = new ValueRange(2500, 9000);
                range.DecimalPlaces = 0;
                range.Suffix = "K";
                var ctl = new StatusControl(EControlType.ValueRangeSlider);
                ctl.TargetRange = range;
                _hs.AddStatusControlToFeature(_hsFeatureRefColorTemperature, ctl);

                var graphic = new StatusGraphic(ImagesStatusDir + "custom-color.png", range);
                _hs.AddStatusGraphicToFeature(_hsFeatureRefColorTemperature, graphic);
                Utils.SetDeviceType(_hsFeatureRefColorTemperature, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(_hsFeatureRefColorTemperature, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        /// <summary>
        /// The infrared slider runs 0–100 % and maps to the bulb's 0–65535 infrared level. It is
        /// created only for products that report infrared.
        /// </summary>
        private void CreateUpdateInfraredFeature(HsDevice dev, bool forceUpdate)
        {
            var hsFeature = dev.Features.Find(f => Utils.GetExtraData(f, ExtraDataTypeKey) == InfraredFeatureType);
            if (hsFeature == null)
            {
                _hsFeatureRefInfrared = CreateFeature(InfraredFeatureType, InfraredFeatureName);
            }
            else
            {
                _hsFeatureRefInfrared = hsFeature.Ref;
            }

            if (Utils.GetDeviceVersion(_hsFeatureRefInfrared) == null || forceUpdate)
            {
                _hs.ClearStatusControlsByRef(_hsFeatureRefInfrared);
                _hs.ClearStatusGraphicsByRef(_hsFeatureRefInfrared);

                var range = new ValueRange(0, 100);
                range.DecimalPlaces = 0;
                range.Suffix = "%";
                var ctl = new StatusControl(EControlType.ValueRangeSlider);
                ctl.TargetRange = range;
                _hs.AddStatusControlToFeature(_hsFeatureRefInfrared, ctl);

                var graphic = new StatusGraphic(ImagesStatusDir + "luminance-100.png", range);
                _hs.AddStatusGraphicToFeature(_hsFeatureRefInfrared, graphic);
                Utils.SetDeviceType(_hsFeatureRefInfrared, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(_hsFeatureRefInfrared, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        /// <summary>
        /// This creates a status-only feature under HsDeviceRef, tagged with the MAC and the type
        /// string that the Find calls in the CreateUpdate methods search for, and returns the new
        /// ref. The caller must have set HsDeviceRef to the parent device first.
        /// </summary>
        private int CreateFeature(string featType, string featName)
        {
            var extraData = new PlugExtraData();
            extraData.AddNamed(ExtraDataMacAddressKey, MacAddress);
            extraData.AddNamed(ExtraDataTypeKey, featType);
            var feature = FeatureFactory.CreateFeature("LIFX", HsDeviceRef)
                .WithName(featName)
                .WithExtraData(extraData)
                .WithMiscFlags(EMiscFlag.StatusOnly)
                .PrepareForHs();
            var featureRef = _hs.CreateFeatureForDevice(feature);

            Logger.LogInfo("Created {0} HS Feature for {1}", featName, Label);
            return featureRef;
        }

        /// <summary>
        /// A ref of 0 means no device was ever found or created, so there is nothing to delete.
        /// </summary>
        public void DeleteHsDevice()
        {
            if (HsDeviceRef > 0)
            {
                _hs.DeleteDevice(HsDeviceRef);
            }
        }

        /// <summary>
        /// The events are applied on a background task, so the caller returns before any LIFX
        /// command is sent. HSBK components start from the last polled state and are overwritten
        /// per event in list order, so for a given feature the last event wins. Power and infrared
        /// are sent immediately inside the loop; the color commands go once after it.
        /// </summary>
        public virtual void ControlDevice(List<ControlEvent> controlEvents)
        {
            Task.Run(async () =>
            {
                try
                {
                    bool turnOn = false;
                    bool setColorWithHue = false;
                    bool setColorWithRgb = false;
                    Color color = default(Color);
                    // These reads require _state from an earlier poll. Without it they throw, and
                    // the catch at the end logs the error, so nothing is sent.
                    ushort kelvin = _state.Kelvin;
                    ushort hue = _state.Hue;
                    ushort saturation = _state.Saturation;
                    ushort brightness = _state.Brightness;

                    foreach (var controlEvent in controlEvents)
                    {
                        if (controlEvent.TargetRef == _hsFeatureRefStatus)
                        {
                            if (controlEvent.ControlValue == 0 || controlEvent.ControlValue == 1)
                            {
                                // The power change goes out at once, before any color command
                                // gathered from later events in the same list.
                                await _controller.Client.SetDevicePowerStateAsync(_lifxDevice, controlEvent.ControlValue == 1);
                            }
                            else
                            {
                                Logger.LogError($"Unsupported control value {controlEvent.ControlValue} for {StatusFeatureName} feature");
                            }
                        }
                        else if (controlEvent.TargetRef == _hsFeatureRefColorControl)
                        {
                            // ControlString must hold at least six hex digits; for example
                            // "FF8000" gives R=255, G=128, B=0. A shorter or non-hex string throws
                            // and the whole batch stops.
                            color = new Color
                            {
                                R = Convert.ToByte(controlEvent.ControlString.Substring(0, 2), 16),
                                G = Convert.ToByte(controlEvent.ControlString.Substring(2, 2), 16),
                                B = Convert.ToByte(controlEvent.ControlString.Substring(4, 2), 16)
                            };
                            setColorWithRgb = true;
                            turnOn = true;
                        }
                        else if (controlEvent.TargetRef == _hsFeatureRefBrightness)
                        {
                            brightness = (ushort)Utils.PercentToCustomScaleValue((int)controlEvent.ControlValue, 0, 65535);
                            setColorWithHue = true;
                            // Unlike the other branches, brightness can clear turnOn: a value of 0
                            // leaves it false, unless a later event sets it again.
                            turnOn = controlEvent.ControlValue > 0;
                        }
                        else if (controlEvent.TargetRef == _hsFeatureRefColorTemperature)
                        {
                            // The cast needs no scaling because the slider's 2500–9000 range
                            // already fits in a ushort.
                            kelvin = (ushort)controlEvent.ControlValue;
                            setColorWithHue = true;
                            turnOn = true;
                        }
                        else if (controlEvent.TargetRef == _hsFeatureRefSaturation)
                        {
                            saturation = (ushort)Utils.PercentToCustomScaleValue((int)controlEvent.ControlValue, 0, 65535);
                            setColorWithHue = true;
                            turnOn = true;
                        }
                        else if (controlEvent.TargetRef == _hsFeatureRefHue)
                        {
                            hue = (ushort)Utils.CustomScaleValueToCustomScale(controlEvent.ControlValue, 0, 360, 0, 65535);
                            setColorWithHue = true;
                            turnOn = true;
                        }
                        else if (controlEvent.TargetRef == _hsFeatureRefInfrared)
                        {
                            var infrared = (ushort)Utils.PercentToCustomScaleValue((int)controlEvent.ControlValue, 0, 65535);
                            await _controller.Client.SetInfraredAsync(_lifxDevice, infrared);
                        }
                    }

                    // If both flags are set, the HSBK command goes first and the RGB command
                    // second, so the RGB color is what remains.
                    if (setColorWithHue)
                    {
                        await _controller.Client.SetColorAsync(_lifxDevice, hue, saturation, brightness, kelvin, TimeSpan.FromMilliseconds(DefaultTransitionTimeMs));
                    }
                    if (setColorWithRgb)
                    {
                        await _controller.Client.SetColorAsync(_lifxDevice, color, kelvin, TimeSpan.FromMilliseconds(DefaultTransitionTimeMs));
                    }

                    // Power-on is sent only when the last poll saw the bulb off; with no state at
                    // all it is skipped.
                    if (_state != null && _state.IsOn == false && turnOn)
                    {
                        await _controller.Client.SetDevicePowerStateAsync(_lifxDevice, true);
                    }
                    // This brings the next poll forward to 600 ms so HomeSeer reflects the result
                    // soon. The timer callback then reverts to the normal interval.
                    ForcePoll(600);
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                }
            });
        }

        /// <summary>
        /// This copies a polled state into every feature that exists. A null state changes nothing,
        /// not even _state.
        /// </summary>
        private void UpdateLightState(LightStateResponse state)
        {
            if (state == null)
                return;

            _state = state;
            // Brightness is reported as 0 % while the bulb is off, even though the bulb keeps its
            // last brightness.
            var brightnessPercent = state.IsOn ? Utils.CustomScaleValueToPercent(state.Brightness, 0, 65535) : 0;
            // Status is 1 only when the bulb is on with non-zero brightness; off, or on at
            // brightness 0, both give 0.
            var statusValue = state.Brightness == 0 ? 0 : state.IsOn ? 1 : 0;

            // Each update is guarded by its ref, so features not created for this product, or
            // before CreateUpdateHsFeatures, are skipped.
            if (_hsFeatureRefStatus > 0)
                _hs.UpdateFeatureValueByRef(_hsFeatureRefStatus, statusValue);
            if (_hsFeatureRefBrightness > 0)
                _hs.UpdateFeatureValueByRef(_hsFeatureRefBrightness, brightnessPercent);
            if (_hsFeatureRefColorTemperature > 0)
                _hs.UpdateFeatureValueByRef(_hsFeatureRefColorTemperature, state.Kelvin);
            if (_hsFeatureRefHue > 0)
                _hs.UpdateFeatureValueByRef(_hsFeatureRefHue, Utils.CustomScaleValueToCustomScale(state.Hue, 0, 65535, 0, 360));
            if (_hsFeatureRefSaturation > 0)
                _hs.UpdateFeatureValueByRef(_hsFeatureRefSaturation, Utils.CustomScaleValueToPercent(state.Saturation, 0, 65535));
        }

        private void UpdateInfrared(ushort infrared)
        {
            if (_hsFeatureRefInfrared > 0)
                _hs.UpdateFeatureValueByRef(_hsFeatureRefInfrared, Utils.CustomScaleValueToPercent(infrared, 0, 65535));
        }

        #region HS events handling
        /// <summary>
        /// The page holds a single numeric input pre-filled with the current interval in seconds
        /// and is returned as JSON.
        /// </summary>
        public string GetJuiConfigPage()
        {
            var configInput = new InputView(PollingIntervalId, "Polling Interval in seconds", _pollInterval.ToString(), EInputType.Number);
            return PageFactory.CreateDeviceConfigPage("device-settings", "Device Settings").WithView(configInput).Page.ToJsonString();
        }

        /// <summary>
        /// Only the input whose id matches PollingIntervalId is handled. A non-numeric value throws
        /// out of this method before anything is saved or restarted.
        /// </summary>
        public bool OnJuiConfigPageChange(Page page)
        {
            foreach (var view in page.Views)
            {
                if (view.Id == PollingIntervalId)
                {
                    if (view is InputView configInput)
                    {
                        // 0 disables scheduled polling, because RestartPolling starts the timer
                        // only for a positive interval.
                        _pollInterval = Convert.ToInt32(configInput.Value);
                        _controller.HS.SaveINISetting("DEVICES", PollingIntervalKey, _pollInterval.ToString(), _controller.IniFile);
                        // Stopping first discards the old timer, so its pending callback fails the
                        // reference check and does not reschedule. RestartPolling then creates a
                        // fresh timer with the new interval and no immediate poll.
                        StopPolling();
                        RestartPolling();
                    }
                }
            }
            return true;
        }
        #endregion

        #region Timer
        /// <summary>
        /// Light state and infrared are read in separate steps, so a timeout on one does not skip
        /// the other. Only TimeoutException is handled here; other exceptions reach the callers,
        /// which log them.
        /// </summary>
        public async Task Poll()
        {
            try
            {
                UpdateLightState(await _controller.Client.GetLightStateAsync(_lifxDevice));
            }
            catch (TimeoutException)
            {
                Logger.LogDebug("Light state request has timed out, " + Label + " is Offline");
                // -1 is the Offline value given its own graphic by CreateUpdateStatusFeature.
                if (_hsFeatureRefStatus > 0)
                    _hs.UpdateFeatureValueByRef(_hsFeatureRefStatus, -1);
            }

            try
            {
                // Infrared is queried only when the product reports infrared, which avoids a
                // request the bulb cannot answer.
                if (_lifxProduct?.Features?.Infrared == true)
                {
                    UpdateInfrared(await _controller.Client.GetInfraredAsync(_lifxDevice));
                }
            }
            catch (TimeoutException)
            {
                Logger.LogDebug("Infrared state request has timed out for " + Label);
            }
        }

        /// <summary>
        /// This optionally starts an immediate background poll, creates the timer on first use, and
        /// arms it once for the configured interval; for example 30 s gives 30000 ms. With an
        /// interval of 0 the timer is created but left stopped.
        /// </summary>
        private void RestartPolling(bool runNow = false)
        {
            if (runNow)
            {
                Task.Run(async () =>
                {
                    try
                    {
                        await Poll();
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex.Message);
                        Logger.LogTrace(ex.ToString());
                    }
                });
            }

            if (_pollTimer == null)
            {
                _pollTimer = new System.Timers.Timer();
                // With AutoReset false the timer fires once per Start, so a slow poll never
                // overlaps the next one; OnPollTimerEvent re-arms it afterwards.
                _pollTimer.AutoReset = false;
                _pollTimer.Elapsed += OnPollTimerEvent;
            }

            if (_pollInterval > 0)
            {
                _pollTimer.Interval = _pollInterval * 1000;
                _pollTimer.Start();
            }
        }

        /// <summary>
        /// Nulling the field, not just stopping the timer, is what lets OnPollTimerEvent recognise
        /// callbacks from a discarded timer.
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
        /// This runs on each timer tick. Any exception from Poll is logged, and the timer is
        /// re-armed in finally so one failed poll does not end polling.
        /// </summary>
        private async void OnPollTimerEvent(Object source, ElapsedEventArgs e)
        {
            try
            {
                await Poll();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            finally
            {
                // A timer replaced by StopPolling and RestartPolling no longer equals _pollTimer,
                // so its late callback does not start a second polling cycle.
                if (ReferenceEquals(source, _pollTimer))
                    RestartPolling();
            }
        }

        /// <summary>
        /// This arms the existing timer to fire after delayMs. If polling was stopped (the timer is
        /// null) it does nothing. The callback then restores the regular interval through
        /// RestartPolling.
        /// </summary>
        public void ForcePoll(int delayMs)
        {
            if (_pollTimer != null)
            {
                _pollTimer.Interval = delayMs;
                _pollTimer.Start();
            }
        }
        #endregion
    }
}
