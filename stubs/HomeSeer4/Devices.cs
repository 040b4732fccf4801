// Stand-in for the HS4 SDK's devices, features, extra data and their factories (HomeSeer.PluginSdk.Devices).
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>
    /// Builds devices and features in memory through chained factory calls: each With or As call
    /// writes into the single NewDeviceData or NewFeatureData that PrepareForHs then hands back as
    /// it is. A feature's shown status is its own status text if set, else the first graphic and
    /// then the first control whose value or range covers its value. This stub's flag enum has only
    /// a few of the HS4 SDK's EMiscFlag members, and the SDK has many more.
    /// </summary>
    public enum EMiscFlag { NoLog, SetDoesNotChangeLastChange, StatusOnly, StatusOnly_Graphic }

    /// <summary>
    /// Only a few of the SDK's EProperty members are here. The real enum also names properties such
    /// as the address and the image.
    /// </summary>
    public enum EProperty { AdditionalStatusData, DeviceType, Interface, Location, Location2, Name, PlugExtraData, Status }

    /// <summary>Named string values a plug-in keeps on a device or feature.</summary>
    public partial class PlugExtraData
    {
        private readonly Dictionary<string, string> _named = new Dictionary<string, string>(System.StringComparer.OrdinalIgnoreCase);

        public bool AddNamed(string key, string value)
        {
            if (_named.ContainsKey(key)) return false;
            _named[key] = value;
            return true;
        }

        public bool ContainsNamed(string key) => _named.ContainsKey(key);

        public string this[string key]
        {
            get => _named[key];
            set => _named[key] = value;
        }

        public IEnumerable<string> NamedKeys => _named.Keys;
    }

    /// <summary>What devices and features have in common.</summary>
    public abstract partial class AbstractHsDevice
    {
        public int Ref { get; set; }
        public string Name { get; set; } = "";
        public string Interface { get; set; } = "";
        public string Location { get; set; } = "";
        public string Location2 { get; set; } = "";
        public double Value { get; set; }
        public string Status { get; set; } = "";
        public PlugExtraData PlugExtraData { get; set; } = new PlugExtraData();
        public TypeInfo TypeInfo { get; set; } = new TypeInfo();
        public HashSet<EMiscFlag> Misc { get; } = new HashSet<EMiscFlag>();
    }

    public partial class HsDevice : AbstractHsDevice
    {
        /// <summary>The device's features, kept in step by the host.</summary>
        public List<HsFeature> Features { get; } = new List<HsFeature>();
    }

    public partial class HsFeature : AbstractHsDevice
    {
        public int AssociatedDevice { get; set; }
        public List<StatusControl> StatusControls { get; } = new List<StatusControl>();
        public List<StatusGraphic> StatusGraphics { get; } = new List<StatusGraphic>();

        /// <summary>The status text HomeSeer shows: the text the plug-in set, else the label of the graphic or control for the value.</summary>
        public string DisplayedStatus
        {
            get
            {
                if (!string.IsNullOrEmpty(Status)) return Status;
                var g = StatusGraphics.FirstOrDefault(s => s.IsValueInRange(Value));
                if (g != null && !string.IsNullOrEmpty(g.Label)) return g.IsRange ? Value.ToString() : g.Label;
                var c = StatusControls.FirstOrDefault(s => s.IsValueInRange(Value));
                return c != null ? c.Label : Value.ToString();
            }
        }
    }

    /// <summary>A device as a plug-in describes it before HomeSeer creates it.</summary>
    public partial class NewDeviceData
    {
        public HsDevice Device { get; set; }
        public List<HsFeature> Features { get; } = new List<HsFeature>();
    }

    public partial class NewFeatureData
    {
        public HsFeature Feature { get; set; }
    }

    public partial class DeviceFactory
    {
        private readonly NewDeviceData _data = new NewDeviceData();

        public static DeviceFactory CreateDevice(string pluginId)
        {
            var f = new DeviceFactory();
            f._data.Device = new HsDevice { Interface = pluginId };
            return f;
        }

        public DeviceFactory WithName(string name) { _data.Device.Name = name; return this; }
        public DeviceFactory WithLocation(string location) { _data.Device.Location = location; return this; }
        public DeviceFactory WithLocation2(string location2) { _data.Device.Location2 = location2; return this; }
        public DeviceFactory WithExtraData(PlugExtraData extraData) { _data.Device.PlugExtraData = extraData; return this; }

        public DeviceFactory AsType(EDeviceType deviceType, int deviceSubType)
        {
            _data.Device.TypeInfo = new TypeInfo { ApiType = EApiType.Device, Type = (int)deviceType, SubType = deviceSubType };
            return this;
        }

        public DeviceFactory WithMiscFlags(params EMiscFlag[] flags) { _data.Device.Misc.UnionWith(flags); return this; }

        public DeviceFactory WithFeature(FeatureFactory feature)
        {
            _data.Features.Add(feature.PrepareForHs().Feature);
            return this;
        }

        public NewDeviceData PrepareForHs() => _data;
    }

    public partial class FeatureFactory
    {
        private readonly NewFeatureData _data = new NewFeatureData();

        public static FeatureFactory CreateFeature(string pluginId)
        {
            var f = new FeatureFactory();
            f._data.Feature = new HsFeature { Interface = pluginId, TypeInfo = new TypeInfo { ApiType = EApiType.Feature } };
            return f;
        }

        public FeatureFactory WithName(string name) { _data.Feature.Name = name; return this; }
        public FeatureFactory WithLocation(string location) { _data.Feature.Location = location; return this; }
        public FeatureFactory WithLocation2(string location2) { _data.Feature.Location2 = location2; return this; }
        public FeatureFactory OnDevice(int deviceRef) { _data.Feature.AssociatedDevice = deviceRef; return this; }
        public FeatureFactory WithExtraData(PlugExtraData extraData) { _data.Feature.PlugExtraData = extraData; return this; }
        public FeatureFactory WithDefaultValue(double value) { _data.Feature.Value = value; return this; }
        public FeatureFactory WithMiscFlags(params EMiscFlag[] flags) { _data.Feature.Misc.UnionWith(flags); return this; }
        public FeatureFactory WithoutMiscFlags(params EMiscFlag[] flags) { _data.Feature.Misc.ExceptWith(flags); return this; }

        public FeatureFactory AsType(EFeatureType featureType, int featureSubType)
        {
            _data.Feature.TypeInfo = new TypeInfo { ApiType = EApiType.Feature, Type = (int)featureType, SubType = featureSubType };
            return this;
        }

        public NewFeatureData PrepareForHs() => _data;
    }
}

namespace HomeSeer.PluginSdk.Devices.Identification
{
    public enum EApiType { NotSpecified, Device, Feature, Sensor }

    /// <summary>
    /// This is a short subset of the SDK's EDeviceType, which has many more device kinds.
    /// </summary>
    public enum EDeviceType { Generic, Light, Thermostat }

    /// <summary>
    /// This is a subset of the SDK's EFeatureType, which has more feature kinds than generic and
    /// the two thermostat ones.
    /// </summary>
    public enum EFeatureType { Generic, ThermostatControl, ThermostatStatus }

    public enum EThermostatControlFeatureSubType { Other, CoolingSetPoint, FanModeSet, HeatingSetPoint, ModeSet }

    public enum EThermostatStatusFeatureSubType { Humidity, OperatingState, Temperature }

    /// <summary>API type, device or feature type and subtype.</summary>
    public partial class TypeInfo
    {
        public EApiType ApiType { get; set; }
        public int Type { get; set; }
        public int SubType { get; set; }
    }
}

namespace HomeSeer.PluginSdk.Devices.Controls
{
    public enum EControlType { Button, ColorPicker, Popup, Select, TextBoxNumber, TextSelectList, ValueRangeDropDown, ValueRangeSlider }

    /// <summary>
    /// This is a subset of the SDK's EControlUse. The real enum has further uses between and after
    /// these, so code that matches on these members sees only part of the SDK's set.
    /// </summary>
    public enum EControlUse
    {
        NotSpecified, On, Off, Dim, Up, Down, ColorControl, CoolSetPoint, HeatSetPoint,
        ThermFanOn, ThermModeAuto, ThermModeCool, ThermModeHeat, ThermModeOff
    }

    /// <summary>A request from HomeSeer to control a feature.</summary>
    public partial class ControlEvent
    {
        public int TargetRef { get; set; }
        public double ControlValue { get; set; }
        public string ControlString { get; set; } = "";
        public EControlUse ControlUse { get; set; }
        public string Label { get; set; } = "";

        public ControlEvent() { }
        public ControlEvent(int targetRef) { TargetRef = targetRef; }
    }

    public partial class ValueRange
    {
        public double Min { get; set; }
        public double Max { get; set; }
        public int DecimalPlaces { get; set; }
        public string Prefix { get; set; } = "";
        public string Suffix { get; set; } = "";

        public ValueRange(double min, double max) { Min = min; Max = max; }
    }

    public partial class ControlLocation
    {
        public int Row { get; set; }
        public int Column { get; set; }
        public int ColumnSpan { get; set; }

        public ControlLocation(int row, int column, int columnSpan = 1) { Row = row; Column = column; ColumnSpan = columnSpan; }
    }

    /// <summary>A button, list or range that controls a feature.</summary>
    public partial class StatusControl
    {
        public EControlType ControlType { get; set; }
        public EControlUse ControlUse { get; set; }
        public string Label { get; set; } = "";
        public double TargetValue { get; set; }
        public ValueRange TargetRange { get; set; } = new ValueRange(0, 0);
        public bool IsRange { get; set; }
        public ControlLocation Location { get; set; }

        public StatusControl(EControlType type) { ControlType = type; }

        public bool IsValueInRange(double value) =>
            IsRange ? value >= TargetRange.Min && value <= TargetRange.Max : value == TargetValue;
    }

    /// <summary>An image and label HomeSeer shows for a value or a range of values.</summary>
    public partial class StatusGraphic
    {
        public string Graphic { get; set; }
        public string Label { get; set; } = "";
        public double Value { get; set; }
        public ValueRange TargetRange { get; set; } = new ValueRange(0, 0);
        public bool IsRange { get; set; }

        public StatusGraphic(string imagePath, double value, string label = "")
        {
            Graphic = imagePath; Value = value; Label = label;
        }

        public StatusGraphic(string imagePath, double minValue, double maxValue)
        {
            Graphic = imagePath; IsRange = true; TargetRange = new ValueRange(minValue, maxValue);
        }

        public StatusGraphic(string imagePath, ValueRange range)
        {
            Graphic = imagePath; IsRange = true; TargetRange = range;
        }

        public bool IsValueInRange(double value) =>
            IsRange ? value >= TargetRange.Min && value <= TargetRange.Max : value == Value;
    }
}
