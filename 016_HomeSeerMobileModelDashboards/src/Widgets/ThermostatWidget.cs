using HomeSeerMobile.Model.Devices;
using Newtonsoft.Json;
using System;

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    /// <summary>
    /// Thermostat tile. It is serialized in its own ThermostatWidgets list, with its Type set to
    /// Thermostat.
    /// </summary>
    [JsonObject]
    public class ThermostatWidget : DeviceWidget
    {
        [JsonProperty("ShowTemperature")]
        public bool ShowTemperature { get; set; } = true;

        /// <summary>
        /// `new` hides the obsolete DeviceWidget property of the same JSON name. Code holding this
        /// object as a DeviceWidget reads the base property, not this one.
        /// </summary>
        [JsonProperty("ShowModeControls")]
        public new bool ShowModeControls { get; set; } = true;

        [JsonProperty("ShowFanModeControls")]
        public new bool ShowFanModeControls { get; set; } = true;

        [JsonProperty("ShowHeatControls")]
        // now used to show controls for setting the heat (setpoint) level as part of the thermostat widget
        public bool ShowHeatControls { get; set; } = true;

        [JsonProperty("ShowCoolControls")]
        // now used to show controls for setting the cool (setpoint) level as part of the thermostat widget
        public bool ShowCoolControls { get; set; } = true;

        [JsonConstructor]
        public ThermostatWidget(string deviceRef) : base(deviceRef, EWidgetType.Thermostat)
        {
        }

        /// <summary>
        /// Throws for non-thermostat devices. Because the device is a thermostat, the base
        /// constructor leaves UseAsToggle false.
        /// </summary>
        public ThermostatWidget(HsDevice device) : base(device, EWidgetType.Thermostat)
        {
            if (!device.IsThermostat)
            {
                throw new ArgumentException("Device is not a thermostat");
            }
        }

        /// <summary>
        /// Converts a DeviceWidget that was saved with the Thermostat type. It copies settings and
        /// grid placement but no dashboard, and ShowTemperature, ShowHeatControls and
        /// ShowCoolControls keep their true defaults.
        /// </summary>
        public ThermostatWidget(DeviceWidget widget) : this(widget.DeviceRef)
        {
            ShowModeControls = widget.ShowModeControls;
            ShowFanModeControls = widget.ShowFanModeControls;

            PrimaryDeviceRef = widget.PrimaryDeviceRef;
            ShowLocation1 = widget.ShowLocation1;
            ShowLocation2 = widget.ShowLocation2;
            ShowStatusText = widget.ShowStatusText;
            ShowControls = widget.ShowControls;
            ShowRelatedDevices = widget.ShowRelatedDevices;
            UseAsToggle = widget.UseAsToggle;
            ConfirmBeforeControl = widget.ConfirmBeforeControl;
            Column = widget.Column;
            Row = widget.Row;
            ColumnSpan = widget.ColumnSpan;
            RowSpan = widget.RowSpan;

        }

        /// <summary>
        /// The base copies the device settings, and CopyFrom adds the thermostat display and control flags.
        /// </summary>
        public ThermostatWidget(ThermostatWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            CopyFrom(widget);
        }

        private void CopyFrom(ThermostatWidget widget)
        {
            ShowModeControls = widget.ShowModeControls;
            ShowFanModeControls = widget.ShowFanModeControls;
            ShowTemperature = widget.ShowTemperature;
            ShowHeatControls = widget.ShowHeatControls;
            ShowCoolControls = widget.ShowCoolControls;
        }
    }
}
