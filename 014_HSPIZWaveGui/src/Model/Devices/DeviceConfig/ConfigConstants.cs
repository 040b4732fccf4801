namespace HSPI_ZWaveGui.Model.Devices.DeviceConfig {
    /// <summary>
    /// The control types used in a device configuration data are required to be lowercase E.g. "droplist".
    /// </summary>
    public enum control_type_value {
        /// <summary>
        /// A textbox control type (E.g. control_type="textbox")
        /// </summary>
        textbox,

        /// <summary>
        /// A droplist control type (E.g. control_type="droplist")
        /// </summary>
        droplist,

        /// <summary>
        /// A checkbox control type (E.g. control_type="checkbox")
        /// </summary>
        checkbox,

        /// <summary>
        /// A header control type (E.g. control_type="header")
        /// </summary>
        header
    }

    /// <summary>
    /// Droplist ranges or Droplist options
    /// </summary>
    public enum droplist_range_options {
        /// <summary>
        /// Droplist ranges (each droplist value and fixed labeled go into 2 lists)
        /// </summary>
        range,

        /// <summary>
        /// Droplist options (droplist values and fixed labels go into a single list and the fixed label is displayed for the values that have it)
        /// </summary>
        options
    }
}
