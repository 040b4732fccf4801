/*
 * Maps users returned by the service and one page of them; GetUserList fills UserList, whose
 * hasMore flag, read from has_more, tells the caller whether a further page_no can be fetched.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace TuyaApi
{
    public class User
    {
        [JsonProperty("uid")]
        public string Uid { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("country_code")]
        public string CountryCode { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("mobile")]
        public string Mobile { get; set; }
    }

    public class UserList
    {
        [JsonProperty("list")]
        public List<User> Users { get; set; }

        [JsonProperty("has_more")]
        public bool hasMore { get; set; }
    }
}
