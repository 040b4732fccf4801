using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeerAPI;

namespace HomeSeerUtil
{
    /// <summary>
    /// Maps a legacy device type to the modern type that the pages choose a card by: 8 is a
    /// thermostat, 10 a media player, 0 anything else.
    /// </summary>
    public static class PluginLegacyTypeUtil
    {
        public const int ModernThermostat = 8;
        public const int ModernMedia = 10;

        public static TypeInfo ToModernType(DeviceTypeInfo_m.DeviceTypeInfo legacy)
        {
            var modern = new TypeInfo { ApiType = EApiType.Device };
            // A legacy device API is numbered as the matching capability.
            if (legacy?.Device_API == (int)Enums.eCapabilities.CA_Thermostat)
                modern.Type = ModernThermostat;
            else if (legacy?.Device_API == (int)Enums.eCapabilities.CA_Music)
                modern.Type = ModernMedia;
            return modern;
        }
    }
}
