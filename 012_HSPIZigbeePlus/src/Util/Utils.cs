using System.IO.Ports;
using System.Linq;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;

namespace HSPI_ZigbeePlus.Util
{
    class Utils
    {
        public static bool IsRunningOnWindows()
        {
            return RuntimeInformation.IsOSPlatform(OSPlatform.Windows);
        }

        public static string[] GetSerialPorts()
        {
            return SerialPort.GetPortNames();
        }

        /// <summary>
        /// The first TCP port from first to last (both included) that nothing listens on, or 0.
        /// </summary>
        public static int GetFirstFreePort(int first, int last)
        {
            var used = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Select(e => e.Port).ToList();
            return Enumerable.Range(first, last - first + 1).FirstOrDefault(port => !used.Contains(port));
        }
    }
}
