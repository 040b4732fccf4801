using System;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HSPI_GoogleNest
{
    /// <summary>
    /// The device helpers as this part calls them, as extension methods; they hand on to the HS4
    /// parts' Utils (011's, linked as TuyaUtils.cs).
    /// </summary>
    static class Utils
    {
        public static string GetExtraData(this int @ref, string key) => HSPI_Tuya.Utils.GetExtraData(@ref, key);

        public static string GetExtraData(this AbstractHsDevice dev, string key) => HSPI_Tuya.Utils.GetExtraData(dev, key);

        public static Version GetDeviceVersion(this int @ref) => HSPI_Tuya.Utils.GetDeviceVersion(@ref);

        public static void SetDeviceVersion(this int @ref, Version version) => HSPI_Tuya.Utils.SetDeviceVersion(@ref, version);

        public static void SetDeviceType(this int @ref, EApiType apiType, int type, int subType) => HSPI_Tuya.Utils.SetDeviceType(@ref, apiType, type, subType);

        public static double ConvertFtoC(this double degrees, int digits) => Math.Round(HSPI_Tuya.Utils.ConvertFtoC(degrees), digits);

        public static double ConvertCtoF(this double degrees, int digits) => Math.Round((1.8 * degrees) + 32, digits);
    }
}
