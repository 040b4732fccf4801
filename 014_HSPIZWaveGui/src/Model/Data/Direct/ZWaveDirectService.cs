/*
 * Gives the Z-Wave GUI direct access to the Z-Wave plugin in the same HomeSeer system by calling
 * its named functions through IHsController.LegacyPluginFunction. Each method packs its arguments
 * into an object array and passes it with the plugin name "Z-Wave" and a function name. Most
 * methods then turn the returned JSON string into a response model with Json.NET. Process-style
 * operations come as start, poll (status, isrunning, result) and abort calls that share one plugin
 * function and differ in their first array element. Exceptions are written to the console and
 * rethrown unchanged to the caller.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZWaveGui.Model;
using HSPI_ZWaveGui.Model.Data.Api;
using HSPI_ZWaveGui.Model.ZWave;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.IO.Compression;
using System.Web;


namespace HSPI_ZWaveGui.Model.Data.Direct
{
    /// <summary>
    /// One class serves three API interfaces (data, config and device config), so callers may see
    /// it through any of them; every member forwards to the Z-Wave plugin in the same way.
    /// </summary>
    public class ZWaveDirectService : DirectService, IZWaveDataApi, HSPI_ZWaveGui.Model.Data.Api.IZWaveConfigApi, IZWaveDeviceConfigApi
    {
		/// <summary>
		/// The controller is passed up to DirectService, and every method below calls
		/// LegacyPluginFunction on _homeSeerSystem.
		/// </summary>
		public ZWaveDirectService(IHsController homeSeerSystem)
         : base(homeSeerSystem) {

        }

		/// <summary>
		/// Although these methods are declared async, none of them awaits anything, so the plugin
		/// call and the deserialization run synchronously on the caller's thread and the task comes
		/// back already finished; an exception is stored in that task and surfaces when it is
		/// awaited.
		/// </summary>
		public async Task<InterfacesList> GetZWaveInterfacesAsync() {
			try {
				// The "ZwaveFunction" entry point takes a two-element array here and in every call
				// below: a command word and an optional argument, which is null in this case. If
				// the plugin returns something that is not a string, as yields null and
				// DeserializeObject throws an ArgumentNullException instead of returning an empty
				// model.
				return JsonConvert.DeserializeObject<InterfacesList>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "interfaces", null }) as string);

			}
			catch (Exception e) {
				// Logging before the bare throw keeps a console trace even if the caller swallows
				// the error, and throw; keeps the original stack trace.
				Console.WriteLine(e);
				throw;
			}
		}

		/// <summary>
		/// Sends the same two-element call with the "interfacemodels" command and deserializes the
		/// reply into a list of interface models.
		/// </summary>
		public async Task<List<ZwaveInterfaceModel>> GetZWaveInterfaceModelsAsync() {
			try {
				return JsonConvert.DeserializeObject<List<ZwaveInterfaceModel>>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "interfacemodels", null }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}
		}

		/// <summary>
		/// A JSON body of null deserializes to a null list, not an empty one.
		/// </summary>
		public async Task<List<string>> GetZNetIPAddressesAsync() {
			try {
				return JsonConvert.DeserializeObject<List<string>>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "znetipaddresses", null }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}
		}

		public async Task<List<string>> GetSerialPortsAsync() {
			try {
				return JsonConvert.DeserializeObject<List<string>>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "serialports", null }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}
		}
		
		/// <summary>
		/// Status is polled with the "status" command and a null argument, so the request names no
		/// interface.
		/// </summary>
		public async Task<JsonResponse> GetZWaveStatusAsync() {
	        try {
		        return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "status", null }) as string);
			}
			catch (Exception e) {
		        Console.WriteLine(e);
		        throw;
		    }

	    }

        /// <summary>
        /// unique fills the second slot and names the interface the operation runs on;
        /// ZWaveStartFunctionAsync with func "add" builds the identical request.
        /// </summary>
        public async Task<JsonResponse> ZWaveStartAddAsync(string unique) {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "add", unique }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }

        }
        public async Task<JsonResponse> ZWaveStartRemoveAsync(string unique) {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { "remove", unique }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }

        }
        /// <summary>
        /// This is the general form of the start calls: func goes into the command slot unchecked,
        /// so "add", "remove" or any other command word reaches the plugin as given.
        /// </summary>
        public async Task<JsonResponse> ZWaveStartFunctionAsync(string func, string unique) {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction", new object[] { func, unique }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }

        }
        /// <summary>
        /// Backup and restore use a separate plugin function, "BackupRestoreUi", with a
        /// three-element array holding the operation, the interface id and the file name, in that
        /// order.
        /// </summary>
        public async Task<JsonResponse> ZWaveBackupRestoreMethodAsync(string func, string interfaceId, string fileName) {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "BackupRestoreUi", new object[] { func, interfaceId, fileName }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }
        }
        /// <summary>
        /// Calls "AdvancedControllerFunctionUi" with a two-element array holding only the operation
        /// and the interface id.
        /// </summary>
        public async Task<JsonResponse> ZWaveDataResetMethodAsync(string func, string interfaceId) {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave",
                        "", "AdvancedControllerFunctionUi", new object[] { func, interfaceId }) as string);
            }
            catch (ArgumentNullException)
            {
	            throw;
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
        }
        /// <summary>
        /// Abort, isrunning and clearstatus send null as the argument, so unlike add and remove
        /// these requests name no interface.
        /// </summary>
        public async Task<JsonResponse> ZWaveAbortProcessAsync() {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(
                        _homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction",
                            new object[] { "abort", null }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }

        }

        public async Task<JsonResponse> ZWaveProcessIsRunningAsync() {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(
                        _homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveFunction",
                            new object[] { "isrunning", null }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }

        }
        public async Task<JsonResponse> ZWaveClearStatusAsync() {
            try {
                return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave",
                        "", "ZwaveFunction", new object[] { "clearstatus", null }) as string);
            }
            catch (Exception e) {
                Console.WriteLine(e);
                throw;
            }

        }
        /// <summary>
        /// Fetches the result for one interface via unique and parses it into JsonResponseResult, a
        /// different model from the JsonResponse used by the other ZwaveFunction calls.
        /// </summary>
        public async Task<JsonResponseResult> GetZWaveProcessResultAsync(string unique) {
	        try {
		        return JsonConvert.DeserializeObject<JsonResponseResult>(_homeSeerSystem.LegacyPluginFunction("Z-Wave",
				        "", "ZwaveFunction", new object[] { "result", unique}) as string);
	        }
	        catch (Exception e) {
		        Console.WriteLine(e);
		        throw;
	        }

        }

	    /// <summary>
	    /// The page-management calls return the plugin's raw string with no deserialization, so a
	    /// non-string result comes back as null rather than throwing.
	    /// </summary>
	    public async Task<string> ShowFeaturePages() {
			try {
		        return _homeSeerSystem.LegacyPluginFunction(
			        "Z-Wave",
			        "",
			        "ManageFeaturePages",
			        new object[] { "show-combo-pages", "z-wave-gui" }) as string;
			}
			catch (Exception e) {
				Console.WriteLine (e);
				throw;
			}

		}

	    /// <summary>
	    /// Hiding sends "show-ui-pages" where showing sends "show-combo-pages"; both send
	    /// "z-wave-gui" as the second element.
	    /// </summary>
	    public async Task<string> HideFeaturePages() {
			try {
		        return _homeSeerSystem.LegacyPluginFunction(
			        "Z-Wave",
			        "",
			        "ManageFeaturePages",
			        new object[] { "show-ui-pages", "z-wave-gui" }) as string;
			}
			catch (Exception e) {
				Console.WriteLine (e);
				throw;
			}

		}

	    /// <summary>
	    /// Toggling the device config page sends "show" or "hide" to "ManageDeviceConfigPage", with
	    /// the same "z-wave-gui" second element.
	    /// </summary>
	    public async Task<string> ShowDeviceConfigPage() {
			try {
		        return _homeSeerSystem.LegacyPluginFunction(
			        "Z-Wave",
			        "",
			        "ManageDeviceConfigPage",
			        new object[] { "show", "z-wave-gui" }) as string;
			}
			catch (Exception e) {
				Console.WriteLine (e);
				throw;
			}

		}

	    public async Task<string> HideDeviceConfigPage() {
			try {
		        return _homeSeerSystem.LegacyPluginFunction(
			        "Z-Wave",
			        "",
			        "ManageDeviceConfigPage",
			        new object[] { "hide", "z-wave-gui" }) as string;
			}
			catch (Exception e) {
				Console.WriteLine (e);
				throw;
			}

		}

        /// <summary>
        /// nodeId goes into the array as a boxed byte, so the signature limits node ids to 0–255.
        /// </summary>
        public async Task<string> RefreshDeviceParameterValues(string homeId, byte nodeId) {
			try {
		        return _homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "RefreshDeviceParameterValues", new object[] { homeId, nodeId }) as string;
			}
			catch (Exception e) {
				Console.WriteLine (e);
				throw;
			}

		}

        /// <summary>
        /// The five values are passed positionally as homeId, nodeId, param, size and value. value
        /// stays a full int and this method never checks it against size; for example, size 1 with
        /// value 300 is passed on as is.
        /// </summary>
        public async Task<string> SetDeviceParameterValue(string homeId, byte nodeId, byte param, byte size, int value) {
			try {
		        return _homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "SetDeviceParameterValue", new object[] { homeId, nodeId, param, size, value }) as string;
			}
			catch (Exception e) {
				Console.WriteLine (e);
				throw;
			}

		}

	    /// <summary>
	    /// The result is unboxed with a direct cast. A null return throws NullReferenceException,
	    /// and a non-bool return throws InvalidCastException; both are logged and rethrown below.
	    /// </summary>
	    public async Task<bool> DeviceSupportsCommandClass(string homeId, byte nodeId, byte commandClassId) {
		    try {
			    return (bool) _homeSeerSystem.LegacyPluginFunction(
				    "Z-Wave",
				    "",
				    "DeviceSupportsCommandClass",
				    new object[] { homeId, nodeId, commandClassId });
		    }
		    catch (Exception e) {
			    Console.WriteLine(e);
			    throw;
		    }
	    }
	    


		/// <summary>
		/// "ZwaveDeviceDiagFunction" takes a three-element array in every call here: the action
		/// ("start", "status" or "abort"), the diagnostic func and the device reference, with
		/// unused slots sent as null.
		/// </summary>
		public async Task<JsonResponse> ZWaveStartDeviceDiagFunctionAsync(string func, string dvRef) {
			try {
		        return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveDeviceDiagFunction", new object[] { "start", func, dvRef }) as string);
			}
			catch (Exception e) {
		        Console.WriteLine(e);
		        throw;
		    }

	    }


		public async Task<JsonResponse> ZWaveAbortDeviceDiagProcessAsync() {
			try {
				return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveDeviceDiagFunction", new object[] { "abort", null, null }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}

		}

	    /// <summary>
	    /// Status is requested with a func and dvRef pair, as at start, and the reply is parsed
	    /// into JsonResponseDeviceDiagStatus rather than JsonResponse.
	    /// </summary>
	    public async Task<JsonResponseDeviceDiagStatus> GetZWaveDeviceDiagStatusAsync(string func, string dvRef) {
		    try {
			    return JsonConvert.DeserializeObject<JsonResponseDeviceDiagStatus>(
				    _homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveDeviceDiagFunction", new object[] { "status", func, dvRef }) as string);
		    }
		    catch (Exception e) {
			    Console.WriteLine(e);
			    throw;
		    }
	    }

		/// <summary>
		/// Firmware updates follow the same start, status and abort pattern through
		/// "ZwaveDeviceFirmwareUpdate". The array holds the action, the device reference and then
		/// the file path, and only the start call fills the path.
		/// </summary>
		public async Task<JsonResponse> ZWaveStartDeviceFirmwareUpdateAsync(string dvRef, string filePath) {
			try {
		        return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveDeviceFirmwareUpdate", new object[] { "start", dvRef, filePath }) as string);
			}
			catch (Exception e) {
		        Console.WriteLine(e);
		        throw;
		    }

	    }


		/// <summary>
		/// Abort names the device through dvRef and sends null in the file path slot.
		/// </summary>
		public async Task<JsonResponse> ZWaveAbortDeviceFirmwareUpdateAsync(string dvRef) {
			try {
				return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveDeviceFirmwareUpdate", new object[] { "abort", dvRef, null }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}

		}

		/// <summary>
		/// Firmware status reuses JsonResponseDeviceDiagStatus, the same model as the diagnostics
		/// status above.
		/// </summary>
		public async Task<JsonResponseDeviceDiagStatus> GetZWaveDeviceFirmwareUpdateStatusAsync(string dvRef) {
			try {
				return JsonConvert.DeserializeObject<JsonResponseDeviceDiagStatus>(
					_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "ZwaveDeviceFirmwareUpdate", new object[] { "status", dvRef, null }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}
		}

		/// <summary>
		/// model, name, config1 and config2 are passed through in that order without any checks,
		/// and the reply is parsed into JsonResponseAddInterface, which differs from the plain
		/// JsonResponse.
		/// </summary>
		public async Task<JsonResponseAddInterface> AddInterfaceAsync(string model, string name, string config1, string config2) {
			try {
						return JsonConvert.DeserializeObject<JsonResponseAddInterface>(_homeSeerSystem.LegacyPluginFunction(
							"Z-Wave",
							"",
							"AddInterface",
					new object[] { model,  name,  config1, config2}) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}


		}

		/// <summary>
		/// Start, stop and delete each send a one-element array holding only the interface's unique
		/// id, each to its own plugin function.
		/// </summary>
		public async Task<JsonResponse> StartInterfaceAsync(string unique) {
			try {
				return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "StartInterface", new object[] { unique }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}


		}

		public async Task<JsonResponse> StopInterfaceAsync(string unique) {
			try {
				return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "StopInterface", new object[] { unique }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}


		}

		public async Task<JsonResponse> DeleteInterfaceAsync (string unique) {
			try {
				return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "DeleteInterface", new object[] { unique }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}


		}

		/// <summary>
		/// Every connection field is sent as a string in a fixed six-element order, and that
		/// position is the only thing that tells the fields apart. Swapping two arguments here
		/// would hand a value to the wrong setting without any error.
		/// </summary>
		public async Task<JsonResponse> UpdateInterfaceAsync(
			string unique, 
			string name,
			string znet,
			string ipaddress,
			string port,
			string comport
		) {
			try {
				return JsonConvert.DeserializeObject<JsonResponse>(_homeSeerSystem.LegacyPluginFunction("Z-Wave", "", "UpdateInterface", new object[] { unique, name, znet, ipaddress, port, comport }) as string);
			}
			catch (Exception e) {
				Console.WriteLine(e);
				throw;
			}


		}
	}
}
