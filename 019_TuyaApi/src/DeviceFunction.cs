using Newtonsoft.Json;

namespace TuyaApi
{
    /// <summary>
    /// One function or status of a device: Values is the JSON text of its range (see EnumType and
    /// IntegerType); DpId is its data point number on the device's LAN protocol.
    /// </summary>
    public class DeviceFunction
    {
        [JsonProperty("code")]
        public string Code { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("values")]
        public string Values { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("dp_id", DefaultValueHandling = DefaultValueHandling.Ignore)]
        public int DpId { get; set; }

        public bool StatusOnly { get; set; }
    }
}
