/*
 * Holds one dashboard's settings as a Newtonsoft.Json object with fixed property names, including
 * the grid or list layout chosen from the enum and a default flag. Deserialization goes through
 * the constructor that takes the name.
 */
using System;
using Newtonsoft.Json;

namespace HomeSeerMobile.Model.Dashboards
{
    public enum DASHBOARD_LAYOUT
    {
        GRID,
        LIST
    }

    /// <summary>
    /// One named dashboard. A negative Index means not yet placed in the dashboard order.
    /// </summary>
    [JsonObject]
    public class Dashboard
    {
        /// <summary>
        /// A new dashboard gets a GUID Id in "N" form, 32 hex digits without dashes; the
        /// JsonProperty attribute lets the deserializer restore a stored Id despite the private
        /// setter.
        /// </summary>
        [JsonProperty("Id")]
        public string Id { get; private set; } = Guid.NewGuid().ToString("N");

        [JsonProperty("Name")]
        public string Name { get; set; }

        [JsonProperty("Index")]
        public int Index { get; set; } = -1;

        [JsonProperty("NumRows")]
        public int NumRows { get; set; }

        [JsonProperty("Layout")]
        public DASHBOARD_LAYOUT Layout { get; set; }

        [JsonProperty("Default")]
        public bool Default { get; set; }

        [JsonConstructor]
        public Dashboard(string name)
        {
            Name = name;
        }
    }
}
