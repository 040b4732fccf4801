/*
 * Static helpers for device extra data, time and temperature conversion, string and path cleanup,
 * and finding the HomeSeer web address and local IPv4 address.
 */
using System;
using System.Net;
using System.Net.Sockets;
using HomeSeer.PluginSdk.Devices;
using System.Net.Http;
using System.Text.RegularExpressions;
using HomeSeer.PluginSdk;
using System.Net.NetworkInformation;

namespace HSPI_HarmonyHub
{
    class Utils
    {
        public static string GetExtraData(AbstractHsDevice dev, string key)
        {
            var plugData = dev.PlugExtraData;
            if (plugData != null && plugData.ContainsNamed(key))
            {
                return plugData[key];
            }

            // A missing PlugExtraData or key yields an empty string rather than null.
            return "";
        }

        public static double DateTimeToUnixTimestamp(DateTime dateTime)
        {
            // Returns milliseconds, not seconds, since 1970-01-01 UTC; e.g. 1970-01-01 00:00:01
            // UTC gives 1000.
            return (TimeZoneInfo.ConvertTimeToUtc(dateTime) -
                   new DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc)).TotalMilliseconds;
        }

        public static string RemoveNonAlphanum(string str)
        {
            // Keeps only ASCII letters, digits and underscores: "Living Room-1" becomes
            // "LivingRoom1".
            Regex rgx = new Regex("[^a-zA-Z0-9_]");
            return rgx.Replace(str, "");
        }

        public static bool IsRunningOnMono()
        {
            return Type.GetType("Mono.Runtime") != null;
        }

        public static string FixPath(string path, bool linux)
        {
            if (linux)
            {
                path = path.Replace("\\", "/");
                path = path.Replace("//", "/");
            }
            else
            {
                path = path.Replace("/", "\\");
                path = path.Replace("\\\\", "\\");
            }
            return path;
        }

        public static double ConvertCtoF(double degrees)
        {
            // Rounded to a whole degree: 21.5 °C gives 70.7, then 71.
            return Math.Round((1.8 * degrees) + 32);
        }

        public static double ConvertFtoC(double degrees)
        {
            // Not rounded, unlike ConvertCtoF: 212 gives 100, 70 gives about 21.1.
            return (.5555555555555556 * (degrees - 32));
        }

        public static string GetHSBaseUrl()
        {
            string ipAndPort = string.Empty;
            var _hs = Controller.GetInstance().HS;

            // The port comes from HomeSeer's settings.ini, defaulting to 80.
            string sPort = _hs.GetINISetting("Settings", "gWebSvrPort", "80", "settings.ini");
            string sbindIP = _hs.GetINISetting("Settings", "gServerAddressBind", "(No Binding)", "settings.ini").Trim();
            // With no bound address, the host's addresses are scanned and the last IPv4 one is
            // kept because the loop does not stop; if there is none the result is an empty string.
            if (sbindIP == "(No Binding)")
            {
                IPHostEntry host;
                host = Dns.GetHostEntry(Dns.GetHostName());
                foreach (IPAddress ip in host.AddressList)
                {
                    if (ip.AddressFamily == AddressFamily.InterNetwork)
                    {
                        ipAndPort = string.Format("http://{0}:{1}/", ip.ToString(), sPort);
                    }
                }
            }
            else
            {
                ipAndPort = string.Format("http://{0}:{1}/", sbindIP, sPort);
            }
            return ipAndPort;
        }

        public static string GetLocalIp()
        {
            IPHostEntry host = Dns.GetHostEntry(Dns.GetHostName());
            foreach (IPAddress ip in host.AddressList)
            {
                // Unlike GetHSBaseUrl, this returns the first IPv4 address found.
                if (ip.AddressFamily == AddressFamily.InterNetwork)
                {
                    return ip.ToString();
                }
            }
            return string.Empty;
        }
    }
}
