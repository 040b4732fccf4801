namespace HomeSeerMobile.Model.Devices
{
    /// <summary>
    /// The device facts a new widget is set up from.
    /// </summary>
    public class HsDevice
    {
        public string Name { get; set; }
        public string Ref { get; set; }
        public bool IsParentDevice { get; set; }
        public bool IsThermostat { get; set; }
        public bool HasOnControl { get; set; }
        public bool HasOffControl { get; set; }

        /// <summary>
        /// A device can be toggled when it can be switched both on and off.
        /// </summary>
        public bool IsToggleCapable() => HasOnControl && HasOffControl;
    }
}
