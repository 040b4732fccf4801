/*
 * Maps one Z-Wave interface entry from the interface list JSON and bases its identity only on
 * Unique. Two instances are equal when they have exactly the same runtime type and the same
 * Unique, whatever their other fields hold. The hash code follows that rule, so equal interfaces
 * land in the same hash bucket when used as dictionary keys or in sets.
 */
using Newtonsoft.Json;
using System;

namespace HSPI_ZWaveGui.Model.ZWave
{

    /// <summary>
    /// Class that maps Z-Wave interface configuration from the interface list request
    /// </summary>
    [Serializable, JsonObject(MemberSerialization.OptOut)]
    public class ZwaveInterface
    {

        [JsonProperty]
        public string Unique { get; set; }

        [JsonProperty]
        public string FriendlyName { get; set; }

        [JsonProperty]
        public string HomeID { get; set; }

        [JsonProperty]
        public bool Disabled { get; set; }

        [JsonProperty]
        public bool Trouble { get; set; }

        [JsonProperty]
        public ZwaveInterfaceModel IFace { get; set; }

        [JsonProperty]
        public string COMPort { get; set; }

        [JsonProperty]
        public string IPAddress { get; set; }

        [JsonProperty]
        public int Port { get; set; }

        [JsonProperty]
        public string ZNETName { get; set; }

        public override string ToString()
        {
            // Shows as the friendly name with the unique id in brackets; for example, FriendlyName
            // Main and Unique ZW1 give Main (ZW1).
            return FriendlyName + " (" + Unique + ")";
        }

        public override bool Equals(Object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (this == obj)
            {
                return true;
            }

            // An exact type check, so an instance of a subclass never equals an instance of this
            // class, even when Unique matches.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            if (!(obj is ZwaveInterface other))
            {
                return false;
            }

            // Must match all attributes
            if (Unique != other.Unique)
            {
                return false;
            }

            return true;
        }

        public override int GetHashCode()
        {
            // A null Unique makes this throw NullReferenceException.
            return Unique.GetHashCode();
        }
    }
}
