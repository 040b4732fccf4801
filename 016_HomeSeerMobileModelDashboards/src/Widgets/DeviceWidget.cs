/*
 * Dashboard widget bound to a device through DeviceRef, persisted through Newtonsoft.Json. It
 * carries display flags, an optional primary device reference, per-feature overrides keyed by
 * string and a list of hidden features. Protected constructors take the widget type, so
 * ThermostatWidget reuses the same setup; new widgets default to a span of 2 columns by 2 rows.
 * The copy constructor and CopyFrom duplicate a widget onto another dashboard, and equality
 * compares only the base widget and DeviceRef.
 */
using HomeSeerMobile.Model.Devices;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    [JsonObject]
    public class DeviceWidget : Widget
    {
        /// <summary>
        /// The device reference
        /// </summary>
        [JsonProperty("DeviceRef")]
        public string DeviceRef { get; }

        private string _primaryDeviceRef;
        [JsonProperty("PrimaryDeviceRef")]
        public string PrimaryDeviceRef { get => _primaryDeviceRef; set => _primaryDeviceRef = value; }

        [JsonProperty("ShowLocation1")]
        public bool ShowLocation1 { get; set; } = true;

        [JsonProperty("ShowLocation2")]
        public bool ShowLocation2 { get; set; } = true;

        [JsonProperty("ShowStatusText")]
        public bool ShowStatusText { get; set; } = true;

        [JsonProperty("ShowControls")]
        public bool ShowControls { get; set; } = true;

        [JsonProperty("ShowRelatedDevices")]
        public bool ShowRelatedDevices { get; set; } = true;

        [JsonProperty("ShowLocation")]
        // no longer in use	as of Feb 24 2021
        public bool ShowLocation { get; set; } = true;

        [JsonProperty("ShowFeatureBar")]
        // no longer in use	as of August 22 2021
        public bool ShowFeatureBar { get; set; } = true;

        [JsonProperty("ShowModeControls")]
        [Obsolete("This is only used by the thermostat widget")]
        // no longer in use	as of Feb 24 2021
        public bool ShowModeControls { get; set; } = true;

        [JsonProperty("ShowFanModeControls")]
        [Obsolete("This is only used by the thermostat widget")]
        // no longer in use	as of Feb 24 2021
        public bool ShowFanModeControls { get; set; } = true;

        [JsonProperty("UseAsToggle")]
        public bool UseAsToggle { get; set; }

        [JsonIgnore]
        public bool IsPrimaryDeviceSet
        {
            // False for null, empty, "-1" or "DO_NOT_USE"; any other value counts as a set primary
            // device.
            get => !string.IsNullOrEmpty(PrimaryDeviceRef) && PrimaryDeviceRef != "-1" && PrimaryDeviceRef != "DO_NOT_USE";
        }


        /// <summary>
        /// Deserialization enters here with DeviceRef and the Device type; the serializer fills the
        /// remaining settable properties afterwards.
        /// </summary>
        [JsonConstructor]
        public DeviceWidget(string deviceRef) : this(deviceRef, EWidgetType.Device)
        {
        }

        public DeviceWidget(HsDevice device) : this(device, EWidgetType.Device)
        {
        }

        protected DeviceWidget(string deviceRef, EWidgetType widgetType) : base(widgetType)
        {
            DeviceRef = deviceRef;
            ColumnSpan = 2;
            RowSpan = 2;
        }

        protected DeviceWidget(HsDevice device, EWidgetType widgetType) : base(widgetType)
        {
            Name = device.Name;
            ColumnSpan = 2;
            RowSpan = 2;
            DeviceRef = device.Ref;
            // Related devices are shown by default only when the device is a parent device.
            ShowRelatedDevices = device.IsParentDevice;
            // Thermostats never get toggle mode, even when they are toggle capable.
            if (!device.IsThermostat && device.IsToggleCapable())
            {
                UseAsToggle = true;
            }
        }

        public DeviceWidget(DeviceWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            DeviceRef = widget.DeviceRef;
            // CopyFrom copies the current display flags, the primary ref and ConfirmBeforeControl.
            // It does not copy AllFeatures, the hidden features or the flags marked as no longer
            // in use, so on the copy these start from their defaults.
            CopyFrom(widget);
        }

        private void CopyFrom(DeviceWidget widget)
        {
            PrimaryDeviceRef = widget.PrimaryDeviceRef;
            ShowLocation1 = widget.ShowLocation1;
            ShowLocation2 = widget.ShowLocation2;
            ShowStatusText = widget.ShowStatusText;
            ShowControls = widget.ShowControls;
            ShowRelatedDevices = widget.ShowRelatedDevices;
            UseAsToggle = widget.UseAsToggle;
            ConfirmBeforeControl = widget.ConfirmBeforeControl;
        }


        protected bool Equals(DeviceWidget other)
        {
            // Only the base fields and DeviceRef decide equality; display flags and feature
            // settings are ignored.
            return base.Equals(other) && DeviceRef == other.DeviceRef;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Because runtime types must match exactly, a ThermostatWidget and a DeviceWidget with
            // the same DeviceRef are never equal.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((DeviceWidget)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                return (base.GetHashCode() * 397) ^ (DeviceRef != null ? DeviceRef.GetHashCode() : 0);
            }
        }

        /// <summary>
        /// Holds the overidden properties of the features of a device widget
        /// </summary>
        [JsonObject]
        public class FeatureProperties
        {
            /// <summary>
            /// Every visibility flag defaults to true, so a new entry shows everything until it is
            /// changed; Order defaults to 0.
            /// </summary>
            public int Ref { get; set; }
            public bool ShowFeature { get; set; } = true;
            public bool ShowName { get; set; } = true;
            public bool ShowStatusImage { get; set; } = true;
            public bool ShowStatusText { get; set; } = true;
            public bool ShowControls { get; set; } = true;

            public int Order { get; set; } 
            public FeatureProperties()
            {
               
            }
        }

        /// <summary>
        /// Written under the JSON name FeatureProperties, with entries keyed by string.
        /// </summary>
        [JsonProperty("FeatureProperties")]
        public Dictionary<string,FeatureProperties>  AllFeatures { get; set; } = new Dictionary<string, FeatureProperties>();

        /// <summary>
        /// Excluded from JSON and null until assigned.
        /// </summary>
        [JsonIgnore]
        public List<FeatureProperties> AllFeaturesTemp { get; set; } = null;


        /// <summary>
        /// Allow this widget to be hidden even if the AO Device Property page controls are set to visible
        /// This enables us to inherit properties from a plugin in a custom widget class
        /// </summary>
        [JsonProperty("HiddenFeatures")]
        private List<string> _hidden_features = new List<string>();

        /// <summary>
        /// The private hidden list is still read and written as HiddenFeatures through its
        /// JsonProperty attribute; this method adds a ref only if it is absent, so these methods
        /// never add duplicates.
        /// </summary>
        public void HideFeature(string feature_ref)
        { 
            if (!_hidden_features.Contains(feature_ref))
            {
                _hidden_features.Add(feature_ref);
            }
        }
        /// <summary>
        /// Removes the ref if it is present; a ref that is not in the list is ignored.
        /// </summary>
        public void ShowFeature(string feature_ref)
        {
            if (_hidden_features.Contains(feature_ref))
            {
                _hidden_features.Remove(feature_ref);
            }
        }

    }
}
