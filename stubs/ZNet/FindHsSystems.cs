// Stand-in for the search of Z-NET interfaces (network devices) on the local network: no search
// leaves this machine, and no Z-NET is on it, so the search finds none.
using System.Collections.Generic;

namespace HSPI_ZigbeePlus.Util
{
    public class HsSystem
    {
        public string LocalIp { get; set; }
        public string Machine { get; set; }
    }

    class FindHsSystems
    {
        public static List<HsSystem> GetZNetSystems()
        {
            return new List<HsSystem>();
        }
    }
}
