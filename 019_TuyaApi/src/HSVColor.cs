/*
 * Maps a colour given as h, s and v JSON numbers, read as doubles.
 */
using Newtonsoft.Json;

namespace TuyaApi
{
    public class HSVColor
    {
        [JsonProperty("h")]
        public double H { get; set; }
        [JsonProperty("s")]
        public double S { get; set; }
        [JsonProperty("v")]
        public double V { get; set; }

    }
}
