using Newtonsoft.Json;
using System.Collections.Generic;

namespace HSPI_ZWaveGui.Model.ZWave
{
    /// <summary>
    /// Build for the request to z-wave server for a list of interfaces.
    /// </summary>
    [JsonObject(MemberSerialization.OptOut)]
    public class InterfacesList
    {

        [JsonProperty]
        public string Name { get; set; }

        [JsonProperty]
        public string Version { get; set; }

        [JsonProperty]
        public List<ZwaveInterface> List { get; set; }
    }
}
