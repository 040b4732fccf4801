using Newtonsoft.Json;

namespace TuyaApi
{
    /// <summary>
    /// Access token as the token endpoints return it; Timestamp is when it was received (Unix ms).
    /// </summary>
    public class Token
    {
        [JsonProperty("access_token")]
        public string AccessToken { get; set; }

        [JsonProperty("refresh_token")]
        public string RefreshToken { get; set; }

        [JsonProperty("uid")]
        public string Uid { get; set; }

        /// <summary>
        /// Lifetime in seconds.
        /// </summary>
        [JsonProperty("expire_time")]
        public long ExpireTime { get; set; }

        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }

        public bool IsExpired()
        {
            return TuyaClient.GetTimestamp() >= Timestamp + ExpireTime * 1000;
        }

        public static Token FromJson(string json)
        {
            return string.IsNullOrEmpty(json) ? null : JsonConvert.DeserializeObject<Token>(json);
        }

        public string ToJson()
        {
            return JsonConvert.SerializeObject(this);
        }
    }
}
