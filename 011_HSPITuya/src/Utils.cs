/*
 * Static helpers shared across the plug-in. They read and write named extra data on HomeSeer
 * devices through the singleton Controller's HS, store a firmware version there and set device
 * types. They also convert temperatures, clean paths and names, build the HomeSeer web base URL
 * and rescale values between ranges. The helpers that take a ref need Controller.HS to be set.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Logging;
using System;
using System.Text.RegularExpressions;

namespace HSPI_Tuya
{
    class Utils
    {
        /// <summary>
        /// Extra data key on device to retrieve/set the firmware version
        /// </summary>
        public const string ExtraDataVersionKey = "version";

        /// <summary>
        /// Returns null when the key is missing or unparseable, because GetExtraData then gives ""
        /// and TryParse fails.
        /// </summary>
        public static Version GetDeviceVersion(int @ref)
        {
            Version version = null;
            Version.TryParse(Utils.GetExtraData(@ref, ExtraDataVersionKey), out version);
            return version;
        }

        public static void SetDeviceVersion(int @ref, Version version)
        {
            // A null version stores a null value under the key rather than removing it.
            Utils.SetExtraData(@ref, ExtraDataVersionKey, version == null ? null : version.ToString());
        }

        /// <summary>
        /// Set device type on HomeSeer feature
        /// </summary>
        /// <param name="ref"></param>
        /// <param name="apiType"></param>
        /// <param name="type"></param>
        /// <param name="subType"></param>
        public static void SetDeviceType(int @ref, EApiType apiType, int type, int subType)
        {
            HomeSeer.PluginSdk.IHsController hs = Controller.GetInstance().HS;
            var newTi = new TypeInfo()
            {
                ApiType = apiType,
                Type = type,
                SubType = subType
            };
            hs.UpdatePropertyByRef(@ref, EProperty.DeviceType, newTi);
        }

        /// <summary>
        /// Returns "" when the device has no extra data or no such key, so callers cannot tell a
        /// missing key from an empty value.
        /// </summary>
        public static string GetExtraData(int @ref, string key)
        {
            HomeSeer.PluginSdk.IHsController hs = Controller.GetInstance().HS;
            var extraData = (PlugExtraData)hs.GetPropertyByRef(@ref, EProperty.PlugExtraData);
            if (extraData != null && extraData.ContainsNamed(key))
            {
                return extraData[key];
            }
            return "";
        }

        /// <summary>
        /// Read-modify-write: other keys are kept, and a new extra-data object is created when the
        /// device has none.
        /// </summary>
        public static void SetExtraData(int @ref, string key, string value)
        {
            HomeSeer.PluginSdk.IHsController hs = Controller.GetInstance().HS;
            var extraData = (PlugExtraData)hs.GetPropertyByRef(@ref, EProperty.PlugExtraData);
            if (extraData == null)
            {
                extraData = new PlugExtraData();
            }
            extraData[key] = value;
            hs.UpdatePropertyByRef(@ref, EProperty.PlugExtraData, extraData);
        }

        public static string GetExtraData(AbstractHsDevice dev, string key)
        {
            var extraData = dev.PlugExtraData;
            if (extraData != null && extraData.ContainsNamed(key))
            {
                return extraData[key];
            }
            return "";
        }

        /// <summary>
        /// Returns milliseconds since the Unix epoch, e.g. 1970-01-01 00:00:01 UTC gives 1000. An
        /// Unspecified DateTime is treated as local time by ConvertTimeToUtc.
        /// </summary>
        public static double DateTimeToUnixTimestamp(DateTime dateTime)
        {
            return (TimeZoneInfo.ConvertTimeToUtc(dateTime) -
                   new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds;
        }

        /// <summary>
        /// Keeps ASCII letters, digits and underscore, e.g. "My Home!" becomes "MyHome".
        /// </summary>
        public static string RemoveNonAlphanum(string str)
        {
            Regex rgx = new Regex("[^a-zA-Z0-9_]");
            return rgx.Replace(str, "");
        }

        public static bool IsRunningOnMono()
        {
            return Type.GetType("Mono.Runtime") != null;
        }

        /// <summary>
        /// Normalizes separators and then collapses doubled ones, e.g. "a\\b" becomes "a//b" and
        /// then "a/b" on Linux, and "a//b" becomes "a\b" on Windows.
        /// </summary>
        public static string FixPath(string path, bool linux)
        {
            if (linux)
            {
                path = path.Replace(@"\", "/");
                path = path.Replace(@"//", "/");
            }
            else
            {
                path = path.Replace(@"/", @"\");
                path = path.Replace(@"\\", @"\");
            }

            return path;
        }

        public static double ConvertCtoF(double degrees)
        {
            // Rounds to whole degrees, e.g. 21.5 gives 70.7 and then 71; ConvertFtoC does not
            // round, so 71 gives about 21.67.
            return Math.Round((1.8 * degrees) + 32);
        }

        public static double ConvertFtoC(double degrees)
        {
            return (5.0 / 9) * (degrees - 32);
        }

        public static string GetHSBaseUrl()
        {
            var hs = Controller.GetInstance().HS;
            // Reads HomeSeer's own web port from settings.ini, defaulting to 80.
            var port = hs.GetINISetting("Settings", "gWebSvrPort", "80", "settings.ini");
            var ip = hs.GetIpAddress();
            return string.Format("http://{0}:{1}/", ip, port);
        }

        #region helper methods for value scaling

        /// <summary>
        /// Integer multiply first, then a rounded double divide, e.g. 128 on 0..255 gives 12800/255
        /// = 50.2, which rounds to 50. Values outside the scale give results below 0 or above 100.
        /// </summary>
        public static int CustomScaleValueToPercent(int value, int scaleStart, int scaleEnd)
        {
            if (scaleEnd > scaleStart)
            {
                return (int)Math.Round((double)((value - scaleStart) * 100) / (scaleEnd - scaleStart));
            }
            else
            {
                // scale is reversed or invalid. just return the value
                return value;
            }
        }

        /// <summary>
        /// For example, 50% on 0..255 gives 127.5, which Math.Round's default to-even rounding
        /// turns into 128.
        /// </summary>
        public static int PercentToCustomScaleValue(int pctValue, int scaleStart, int scaleEnd)
        {
            if (scaleEnd > scaleStart)
            {
                return (int)Math.Round(scaleStart + ((double)pctValue * (scaleEnd - scaleStart) / 100));
            }
            else
            {
                // scale is reversed or invalid. just return the value
                return pctValue;
            }
        }

        /// <summary>
        /// Linear map between ranges, e.g. 25 on 0..50 gives 500 on 0..1000. Unlike the int helpers
        /// above, a non-increasing range throws instead of passing the value through.
        /// </summary>
        public static double CustomScaleValueToCustomScale(double value, double fromStart, double fromEnd, double toStart, double toEnd)
        {
            if (toEnd > toStart && fromEnd > fromStart)
            {
                // (((oldValue - oldMin) * newRange) / oldRange) + newMin
                return Math.Round(toStart + ((value - fromStart) * (toEnd - toStart) / (fromEnd - fromStart)));
            }
            else
            {
                // scale is reversed or invalid.
                throw new ArgumentException("fromEnd must be > fromStart and toEnd must be > toStart");
            }
        }

        #endregion
    }
}
