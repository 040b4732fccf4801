/*
 * Maps one device record from the service's JSON, including its status list of code/value pairs,
 * and works out which category to use for it, overriding the reported one for a single product id.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
namespace TuyaApi
{
    public class Device
    {
        [JsonProperty("uuid")]
        public string UUId { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("ip")]
        public string Ip { get; set; }

        [JsonProperty("status")]
        public List<DeviceStatus> Status { get; set; }

        [JsonProperty("category")]
        public string Category { get; set; }

        [JsonProperty("product_id")]
        public string ProductId { get; set; }

        [JsonProperty("online")]
        public bool Online { get; set; }

        [JsonProperty("id")]
        public string DeviceId { get; set; }

        [JsonProperty("time_zone")]
        public string TimeZone { get; set; }

        [JsonProperty("local_key")]
        public string LocalKey { get; set; }

        /// <summary>
        /// Returns "cz" when ProductId equals the fixed id below, and otherwise the reported
        /// Category, which may be null.
        /// </summary>
        public string GetRealCategory()
        {
            if (this.ProductId == "DEQevYCSHLnbDube") { return "cz"; }
            return this.Category; 
        }
    }
}
