/*
 * Maps a JSON object of lighting control values: the change_mode string, plus bright, temperature
 * and h, s and v read as doubles, so integer JSON values also load.
 */
using Newtonsoft.Json;

namespace TuyaApi
{
    public class ControlData {
        [JsonProperty("change_mode")]
        public string ChangeMode { get; set; }
        [JsonProperty("bright")]
        public double Brightness { get; set; }
        [JsonProperty("temperature")]
        public double Temperature { get; set; }
        [JsonProperty("h")]
        public double H { get; set; }
        [JsonProperty("s")]
        public double S { get; set; }
        [JsonProperty("v")]
        public double V { get; set; }
    }
}
