using Newtonsoft.Json;
using System;

namespace HSPI_ZWaveGui.Model.ZWave
{

    /// <summary>
    /// Class for mapping the full information about a ZWave interface from the interface list request to the zwave web server
    /// </summary>
    [Serializable, JsonObject(MemberSerialization.OptOut)]
    public class ZwaveInterfaceModel
    {

        [JsonProperty]
        public EInterfaceModel ZModel { get; set; }

        [JsonProperty]
        public EInterfaceType ZType { get; set; }

        [JsonProperty]
        public string ZModelName { get; set; }

        /// <summary>
        /// Used by deserialization, which sets ZModel and ZType from the JSON without the check
        /// below.
        /// </summary>
        public ZwaveInterfaceModel()
        {
        }

        public ZwaveInterfaceModel(EInterfaceModel Model)
        {
            // Undefined enum values throw. ZNET and d_ETHERNET map to ETHERNET; every other model
            // maps to SERIAL.
            if (!Enum.IsDefined(typeof(EInterfaceModel), Model))
            {
                throw new Exception("You must provide a valid model when initializing this class.");
            }
            this.ZModel = Model;
            if (Model == EInterfaceModel.ZNET || Model == EInterfaceModel.d_ETHERNET)
            {
                this.ZType = EInterfaceType.ETHERNET;
            }
            else
            {
                this.ZType = EInterfaceType.SERIAL;
            }
        }
    }
}
