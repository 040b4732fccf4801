/*
 * Maps the JSON "range" array of an enum-typed value to strings.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace TuyaApi
{
    public class EnumType
    {
        [JsonProperty("range")]
        public List<string> Range { get; set; }
    }
}
