using System;
using System.Threading.Tasks;

namespace HSPI_ZWaveGui.Model.Data.Api {
    /// <summary>
    /// Contract that describes how to access device configuration related data from the HomeSeer Z-Wave Plugin as JSON
    /// </summary>
    public interface IZWaveDeviceConfigApi {
        /// <summary>
        /// Refreshes the current device configuration parameter values
        /// </summary>
        /// <param name="homeId">
        /// The Home ID (E.g. 1234567890)
        /// </param>
        /// <param name="nodeId">
        /// The Z-Wave Node ID (a Byte)
        /// </param>
        /// <returns>
        /// A JSON object containing: success = true if successful, otherwise false with set the message for the failure.
        /// </returns>
        Task<string> RefreshDeviceParameterValues(string homeId, byte nodeId);

        /// <summary>
        /// Sets an individual Z-Wave parameter value for a specific device
        /// </summary>
        /// <param name="homeId">
        /// The Home ID (E.g. 1234567890)
        /// </param>
        /// <param name="nodeId">
        /// The Z-Wave Node ID (a Byte)
        /// </param>
        /// <param name="param">
        /// The Z-Wave parameter number (as a byte)
        /// </param>
        /// <param name="size">
        /// The Z-Wave parameter size (as a byte)
        /// </param>
        /// <param name="value">
        /// The new value of the parameter (as an int)
        /// </param>
        /// <returns>
        /// A JSON object containing: success = true if successful, otherwise false with set the message for the failure.
        /// </returns>
        Task<string> SetDeviceParameterValue(string homeId, byte nodeId, byte param, byte size, int value);

        Task<bool> DeviceSupportsCommandClass(string homeId, byte nodeId, byte commandClassId);
    }
}
