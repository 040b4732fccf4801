/*
 * Carries one pushed device update, filled by Json.NET from devId, productKey, dataId and status;
 * Controller routes it to a mapping by DeviceId.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace HSPI_Tuya
{
    /// <summary>
    /// Message Event handler for device updates
    /// </summary>
    public class OMDeviceUpdate
    {

        [JsonProperty("devId")]
        public string DeviceId { get; set; }

        [JsonProperty("productKey")]
        public string ProductKey { get; set; }

        [JsonProperty("dataId")]
        public string DataId { get; set; }

        [JsonProperty("status")]
        public List<Dictionary<string, Object>> Status { get; set; }
    }
}
