/*
 * Maps the JSON description of an integer value: min, max, scale and step as integers, and a unit
 * string.
 */
using Newtonsoft.Json;
namespace TuyaApi
{
    public class IntegerType
    {
        [JsonProperty("min")]
        public int Min { get; set; }
        [JsonProperty("max")]
        public int Max { get; set; }
        [JsonProperty("scale")]
        public int Scale { get; set; }
        [JsonProperty("step")]
        public int Step { get; set; }
        [JsonProperty("unit")]
        public string Unit { get; set; }
    }
}
