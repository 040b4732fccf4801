using HomeSeer.PluginSdk.Devices.Controls;
using System.Collections.Generic;
using TuyaApi;

namespace HSPI_Tuya
{
    /// <summary>
    /// Base class for all functions. LIst of status rather than single for potential extensions
    /// </summary>
    abstract class BaseFunctionMapping
    {
        /// <summary>
        /// The cloud function code that commands are sent to and updates are reported under.
        /// </summary>
        public string Code { get; set; }

        public BaseFunctionMapping(string code)
        {
            Code = code;
        }

        /// <summary>
        /// latestStatus holds the last known values by code, letting one control produce several
        /// cloud commands.
        /// </summary>
        public abstract DeviceCommands GetCommands(ControlEvent cc, Dictionary<string, DeviceStatus> latestStatus);

        /// <summary>
        /// May return an empty list when the status should not change any controller value.
        /// </summary>
        public abstract List<ValueUpdate> GetValueUpdates(DeviceStatus update, Dictionary<string, DeviceStatus> latestStatus);
    }
}
