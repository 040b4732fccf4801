/*
 * Adds an inbound Windows Firewall rule that allows TCP traffic for one program, by running netsh
 * and waiting for it to exit.
 */
using System.Diagnostics;

namespace HSPI_ZigbeePlus.Util
{
    /// <summary>
    /// Windows Firewall rules, added with netsh (Windows only).
    /// </summary>
    class WindowsFirewallUtility
    {
        public static void AddRuleForTcp(string name, string program)
        {
            var process = Process.Start(new ProcessStartInfo("netsh", $"advfirewall firewall add rule name=\"{name}\" dir=in action=allow protocol=TCP program=\"{program}\" enable=yes")
            {
                UseShellExecute = false
            });
            // Blocks until netsh finishes; its exit code is not checked.
            process.WaitForExit();
        }
    }
}
