using System.Threading.Tasks;

namespace HSPI_ZWaveGui.Model.Data.Api {
    /// <summary>
    /// Contract that describes how to access plugin configuration related data from the HomeSeer Z-Wave Plugin as JSON
    /// </summary>
    public interface IZWaveConfigApi {
        /// <summary>
        /// Makes feature pages visible
        /// </summary>
        /// <returns>
        /// References to the feature pages of the plugins if successful, otherwise a descriptive error message
        /// </returns>
        Task<string> ShowFeaturePages();

        /// <summary>
        /// Hides the feature pages  
        /// </summary>
        /// <returns>
        /// References to the feature pages of the plugins if successful, otherwise a descriptive error message
        /// </returns>
        Task<string> HideFeaturePages();

        /// <summary>
        /// Makes the device configuration page visible  
        /// </summary>
        /// <returns>
        /// References to the device configuration pages of the plugins if successful, otherwise a descriptive error message
        /// </returns>
        Task<string> ShowDeviceConfigPage();

        /// <summary>
        /// Makes the device configuration page invisible  
        /// </summary>
        /// <returns>
        /// References to the device configuration pages of the plugins if successful, otherwise a descriptive error message
        /// </returns>
        Task<string> HideDeviceConfigPage();
    }
}
