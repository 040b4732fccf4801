/*
 * Maps the JSON shapes for a category's functions, a device's specifications, a batch of commands
 * and a single status entry; DeviceStatus serves both as a reported status and as a command to
 * send.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace TuyaApi
{
    public class DeviceCategoryFunctions
    {
        [JsonProperty("category")]
        public string Category { get; set; }

        [JsonProperty("functions")]
        public List<DeviceFunction> Functions { get; set; }

        /// <summary>
        /// Returns the first function whose Code equals code, or null when none matches or
        /// Functions itself is null.
        /// </summary>
        public DeviceFunction GetFunction(string code)
        {
            return this.Functions?.Find(f => f.Code == code);
        }
    }

    public class DeviceSpecifications
    {
        [JsonProperty("category")]
        public string Category { get; set; }

        [JsonProperty("functions")]
        public List<DeviceFunction> Functions { get; set; }

        [JsonProperty("status")]
        public List<DeviceFunction> Status { get; set; }
    }

    public class DeviceCommands
    {
        [JsonProperty("commands")]
        public List<DeviceStatus> Commands { get; set; }
    }

    public class DeviceStatus
    {
        [JsonProperty("code")]
        public string Code { get; set; }

        [JsonProperty("value")]
        public object Value { get; set; }
    }
}
