using System.Threading.Tasks;

namespace HSPI_ZWaveGui.Model.Data.Api {
    /// <summary>
    /// Contract that describes how to access data from HomeSeer as JSON
    /// </summary>
    public interface IHsJsonDataApi {
        /// <summary>
        /// Returns the version of HomeSeer
        /// </summary>
        /// <returns>
        /// Current version of HS3 (E.g. 3.0.0.325)
        /// </returns>
        Task<string> GetHsVersionAsync();

        /// <summary>
        /// Returns the version of the Z-Wave Plugin
        /// </summary>
        /// <returns>
        /// Current version of Z-wave plugin (E.g 3.10.0.1)
        /// </returns>
        Task<string> GetZWavePluginVersionAsync();
    }
}
