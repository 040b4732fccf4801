using Newtonsoft.Json;
using HSPI_ZWaveGui.Model.ZWave;
using System.Threading.Tasks;
using System.Collections.Generic;

namespace HSPI_ZWaveGui.Model.Data.Api {
    /// <summary>
    /// Contract that describes how to access data from the HomeSeer Z-Wave Plugin as JSON
    /// </summary>
    public interface IZWaveDataApi {
        #region Z-Wave Plugin Interface Methods

        /// <summary>
        /// Returns a list of interfaces used by the Z-Wave plugin
        /// </summary>
        /// <returns>
        /// A list of interfaces used by the plugin
        /// </returns>
        Task<InterfacesList> GetZWaveInterfacesAsync();

        /// <summary>
        /// Returns a list of interfaces used by the Z-Wave plugin
        /// </summary>
        /// <returns>
        /// A list of interfaces used by the plugin
        /// </returns>
        Task<List<ZwaveInterfaceModel>> GetZWaveInterfaceModelsAsync();

        /// <summary>
        /// Returns a list of serial ports found by the Z-Wave plugin
        /// </summary>
        /// <returns>
        /// A list of serial ports found by the plugin
        /// </returns>
        Task<List<string>> GetSerialPortsAsync();

        /// <summary>
        /// Returns a list of Znet master controller IP Addresses found by the Z-Wave plugin
        /// </summary>
        /// <returns>
        /// A list of Znet master controller IP Addresses found by the Z-Wave plugin
        /// </returns>
        Task<List<string>> GetZNetIPAddressesAsync();

        /// <summary>
        /// Gets the current Z-Wave startup status
        /// </summary>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful GetZWaveStatus request, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> GetZWaveStatusAsync();

        /// <summary>
        /// Tells the Z-Wave plugin to enable add device mode (include a device)
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to use
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveStartAdd, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveStartAddAsync(string unique);

        /// <summary>
        /// Tells the Z-Wave plugin to enable remove device mode (exclude a device)
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to use
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveStartRemove, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveStartRemoveAsync(string unique);

        /// <summary>
        /// Tells the Z-Wave Plugin to enable the add device security mode  (straight from the Z-Wave plugin)
        /// </summary>
        /// <param name="func">
        /// The secure add function to perform (E.g. addunsecure)
        /// </param>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to use
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveStartSecureAdd, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveStartFunctionAsync(string func, string unique);

        /// <summary>
        /// Backs up or restores a Z-Wave interface
        /// </summary>
        /// <param name="func">
        /// backup or restore
        /// </param>
        /// <param name="interfaceId">
        /// the Z-Wave interface unique id is required to perform the backup or restore operation
        /// </param>
        /// <param name="fileName">
        /// the file name to backup to or restore from
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveBackupZRestore, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveBackupRestoreMethodAsync(string func, string interfaceId, string fileName);

        /// <summary>
        /// Resets a Z-Wave interface
        /// </summary>
        /// <param name="func">
        /// Soft or Hard reset of the controller
        /// </param>
        /// <param name="interfaceId">
        /// the Z-Wave interface unique id is required to perform the backup or restore operation
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveDataReset, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveDataResetMethodAsync(string func, string interfaceId);

        /// <summary>
        /// Tells the Z-Wave plugin to abort the active process (E.g. add/remove mode, secure add, remove mode, etc)
        /// </summary>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveAbortProcess, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveAbortProcessAsync();

        /// <summary>
        /// Gets the Z-Wave plugin background process running status
        /// </summary>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveProcessIsRunning, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveProcessIsRunningAsync();

        /// <summary>
        /// Clears stuck Z-Wave process statuses using both the ZWave DLL and ZWave plugin methods
        /// so that we can send new Z-Wave commands
        /// </summary>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveClearStatus, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveClearStatusAsync();

        /// <summary>
        /// Gets the final status of a Z-Wave Process and returns a JSON object containing whether the process
        /// succeeded or failed, etc.
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to use
        /// </param>
        /// <returns>
        /// A JSON object containing: boolIsSuccess (true for successful GetZWaveProcessResult, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponseResult> GetZWaveProcessResultAsync(string unique);

        #endregion 

        #region Device Config
        //Device specific functions to get, set and update device parameters
        /// <summary>
        /// Starts a specified function on a device
        /// </summary>
        /// <param name="func">
        /// the function to start on the device (E.g. healnode, neighborupdate, assignreturnroute)
        /// </param>
        /// <param name="dvRef">
        /// the device reference for which we are starting the process
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveStartDeviceDiagFunction, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveStartDeviceDiagFunctionAsync(string func, string dvRef);

        /// <summary>
        /// Tells the Z-Wave Plugin to abort the active process on a device (E.g. healnode, neighborupdate, assignreturnroute)
        /// </summary>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveAbortDeviceDiagProcess, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveAbortDeviceDiagProcessAsync();

        /// <summary>
        /// Gets the final device status of a Z-Wave Process
        /// </summary>
        /// <param name="func">
        /// the function referred to in the diag (must get last diag)
        /// </param>
        /// <param name="dvRef">
        /// A reference to the device on which we are performing the Z-Wave process
        /// </param>
        Task<JsonResponseDeviceDiagStatus> GetZWaveDeviceDiagStatusAsync(string func, string dvRef);

        /// <summary>
        /// Starts a firmware upgrade on a device
        /// </summary>
        /// <param name="dvRef">
        /// the device reference for which we are starting the process
        /// </param>
        /// <param name="filePath">
        /// A reference to the .z-wave firmware file
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful FirmwareUpgrade, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveStartDeviceFirmwareUpdateAsync(string dvRef, string filePath);

        /// <summary>
        /// Tells the Z-Wave Plugin to abort the active firmware update process on a device
        /// </summary>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful ZWaveAbortDeviceFirmwareUpdate, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> ZWaveAbortDeviceFirmwareUpdateAsync(string dvRef);

        /// <summary>
        /// Gets the final device status of a Z-Wave Process
        /// </summary>
        /// <param name="dvRef">
        /// A reference to the device on which we are updating firmware
        /// </param>
        Task<JsonResponseDeviceDiagStatus> GetZWaveDeviceFirmwareUpdateStatusAsync(string dvRef);

        #endregion

        #region Interface configuration

        /// <summary>
        /// Add an interface
        /// </summary>
        /// <param name="model">
        /// Name of the interface (ZWAVE, ZWAVESERIAL, ZNET, etc)
        /// </param>
        /// <param name="name">
        /// The Name of the interface
        /// </param>
        /// <param name="config1">
        /// Config 1 for the Interface (typically MySerialPortName1, MyZWaveAPI, or MyZNetIP)
        /// </param>
        /// <param name="config2">
        /// Config 2 for the Interface (typically MasterZWaveControllerIPAddress, or blank if it's Serial)
        /// </param>
        /// <returns>
        /// A JSON object containing Success, Message, NewInterfaceUnique
        /// </returns>
        Task<JsonResponseAddInterface> AddInterfaceAsync(string model, string name, string config1, string config2);

        /// <summary>
        /// Starts a specified Z-Wave Interface using the instance ID
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to use
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful StartInterface, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> StartInterfaceAsync(string unique);

        /// <summary>
        /// Stops a specified Z-Wave Interface using the instance ID
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface instance to use
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful StopInterface, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> StopInterfaceAsync(string unique);

        /// <summary>
        /// Deletes a specified Z-Wave Interface using the instance ID
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to delete
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful DeleteInterface, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> DeleteInterfaceAsync(string unique);

        /// <summary>
        /// Updates a specified Z-Wave Interface using the instance ID
        /// </summary>
        /// <param name="unique">
        /// A unique identifier for the Z-Wave Interface to update
        /// </param>
        /// <param name="name">
        /// A new name for the Z-Wave Interface
        /// </param>
        /// <param name="znet">
        /// "true" or "false" => The Z-wave interface is of an znet type
        /// </param>
        /// <param name="ipaddress">
        /// The ip of the Z-Wave controller for znet interface type
        /// </param>
        /// <param name="port">
        /// the port used for ipaddress for znet interface type
        /// </param>
        /// <param name="comport">
        /// The com port used for serial interface type
        /// </param>
        /// <returns>
        /// A JSON object containing:  boolIsSuccess (true for successful UpdateInterface, false otherwise),
        /// successMessage (returned along with boolIsSuccess = true), ErrorMessage (returned along with
        /// boolIsSuccess = false).
        /// </returns>
        Task<JsonResponse> UpdateInterfaceAsync(string unique, string name, string znet, string ipaddress, string port, string comport);
        #endregion
    }
}
