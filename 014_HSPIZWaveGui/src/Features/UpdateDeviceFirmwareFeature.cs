/*
 * Runs a firmware update wizard page for one Z-Wave device. The browser uploads the file through
 * PostBackProc, which renames the temporary upload to the client's file name and keeps its path in
 * _firmwareFile. Client requests then follow a fixed order: check-firmware-file confirms that
 * upload, start-firmware-update hands the device ref and stored path to the Z-Wave service, and
 * get-firmware-update-status is re-requested through callback page actions carrying 2000 until the
 * service reports the process stopped. abort-firmware-update can be sent at any point. Every
 * request is read through UpdateDeviceFirmwareRequest, which requires a "ref" entry.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;

using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HomeSeer.PluginSdk.Features;
using QuareVio;
using HSPI_ZWaveGui.Model.Data;
using HSPI_ZWaveGui.Model.Data.Api;
using JsonResponse = HomeSeer.PluginSdk.Features.Responses.JsonResponse;

namespace HSPI_ZWaveGui.Features {
    public class UpdateDeviceFirmwareFeature : AbstractFeaturePage {
        /// <summary>
        /// Request names sent by the page; the constructor binds each one to its handler.
        /// </summary>
        private const string CheckFirmwareFileKey = "check-firmware-file";

        private const string StartFirmwareUpdateKey = "start-firmware-update";

        private const string GetFirmwareUpdateStatusKey = "get-firmware-update-status";

        private const string AbortFirmwareUpdateKey = "abort-firmware-update";

        /// <summary>
        /// Full path of the last accepted upload. It is cleared on every upload attempt, stays
        /// empty until a move succeeds, and is read by both the check and start handlers, so an
        /// upload must come before them.
        /// </summary>
        private string _firmwareFile;

        /// <summary>
        /// Resolved from the ZWaveDataService singleton on every access rather than cached.
        /// </summary>
        private IZWaveDataApi ZWaveService => ZWaveDataService.GetInstance().ZWaveService;

        public UpdateDeviceFirmwareFeature() {
            _firmwareFile = "";

            RegisterRequestCallback(CheckFirmwareFileKey, CheckFirmwareFile);
            RegisterRequestCallback(StartFirmwareUpdateKey, StartFirmwareUpdate);
            RegisterRequestCallback(GetFirmwareUpdateStatusKey, GetStatus);
            RegisterRequestCallback(AbortFirmwareUpdateKey, Abort);
        }

        public override string Title { get; set; } = "Update Firmware";

        public override string FileName { get; set; } = "update-device-firmware.html";

        /// <summary>
        /// Upload posts are recognised by "qqfile" appearing anywhere in the data; all other posts
        /// go to the base class.
        /// </summary>
        public override string PostBackProc(string data, string user, int userRights) {
            // The firmware file upload plugin sends this POST data
            if (data.Contains("qqfile")) {
                try {
                    // The post is URL-encoded: qqfile carries the client file name and
                    // FirmwareFileUpload_Temp_File the path where the upload was stored.
                    var queryData = HttpUtility.ParseQueryString(data);
                    // GetFileName drops any directory part of the client name, e.g. "a/b/fw.bin"
                    // becomes "fw.bin".
                    var uploadedFileName = Path.GetFileName(queryData["qqfile"]);
                    var filePath = queryData["FirmwareFileUpload_Temp_File"];

                    // Reset the firmware file
                    _firmwareFile = "";

                    // Only a file in the temporary folder, where uploads land, is taken as the upload
                    if (!string.IsNullOrEmpty(uploadedFileName) && uploadedFileName != "." && uploadedFileName != ".."
                        && Path.GetFullPath(filePath).StartsWith(Path.GetTempPath(), StringComparison.Ordinal)) {
                        // The upload is renamed inside its own folder to the client name, so the
                        // stored path ends with the name the page later sends to
                        // check-firmware-file.
                        var pathOnly = Path.GetDirectoryName(filePath);
                        var destinationFile = Path.Combine(pathOnly, uploadedFileName);

                        // File.Move throws when the destination already exists, so a leftover file
                        // of that name is removed first.
                        if (File.Exists(destinationFile))
                            File.Delete(destinationFile);

                        File.Move(filePath, destinationFile);

                        // Set the new firmware file so that we can attempt to upload later
                        _firmwareFile = destinationFile;
                    }
                }
                catch (Exception ex) {
                    // Any path or file error lands here with _firmwareFile still empty, so the
                    // later check reports that no file was uploaded.
                    Logging.Log(ex);
                }

                // The reply to an upload is always empty; success is only confirmed by the
                // check-firmware-file request.
                return "";
            }

            return base.PostBackProc(data, user, userRights);
        }

        private JsonResponse CheckFirmwareFile(JsonRequest request) {
            try {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var jsonRequest = new UpdateDeviceFirmwareRequest(request);

                if (!string.IsNullOrWhiteSpace(jsonRequest.FirmwareFileName) && !string.IsNullOrWhiteSpace(_firmwareFile)) {
                    // The file passes only if the stored path ends with the client's name and
                    // still exists, e.g. stored "/tmp/up/fw.bin" with name "fw.bin" advances the
                    // stepper.
                    if (_firmwareFile.EndsWith(jsonRequest.FirmwareFileName) && File.Exists(_firmwareFile)) {
                        // File was uploaded
                        pageActions.Add(new FeaturePageAction("next_step", "#process-stepper", null));
                    }
                    else {
                        // File wasn't uploaded
                        pageActions.Add(new FeaturePageAction("alert", "", "Something went wrong while uploadinbg the file. Please try again"));
                    }
                }
                else {
                    // Reached when the page sent no file name or no upload was accepted.
                    pageActions.Add(new FeaturePageAction("alert", "", "No firmware file uploaded. Please try again"));
                }

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex) {
                Logging.Log(ex);
                // The exception is logged and then rethrown so the caller still sees the failure.
                throw;
            }
        }

        /// <summary>
        /// Any non-blank Response from the service means the start failed: the message is shown and
        /// the stepper jumps to step 5. An empty Response shows the log and starts status polling.
        /// </summary>
        private JsonResponse StartFirmwareUpdate(JsonRequest request) {
            try {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var jsonRequest = new UpdateDeviceFirmwareRequest(request);
                // Blocks on the async call and passes the stored path as it is, which is empty if
                // no upload was accepted.
                var apiResponse = ZWaveService.ZWaveStartDeviceFirmwareUpdateAsync(jsonRequest.DeviceRef, _firmwareFile).Result;

                if (!string.IsNullOrWhiteSpace(apiResponse.Response)) {
                    // failed to start
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Firmware Update FAILED. Please try again. - " + apiResponse.Response));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                }
                else {
                    // succeeded to start
                    pageActions.Add(new FeaturePageAction("show", "#step4-log", null));
                    // The same request data, including the ref, is re-sent under the status key so
                    // that the callback reaches GetStatus.
                    jsonRequest.Request = GetFirmwareUpdateStatusKey;
                    pageActions.Add(new FeaturePageAction("callback", "2000", jsonRequest.ToJson()));
                }

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex) {
                Logging.Log(ex);
                throw;
            }
        }

        /// <summary>
        /// Each call fetches the current status, redraws the log, and either finishes the wizard or
        /// returns another callback; repeated calls form the polling loop.
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request) {
            try {
                var jsonRequest = new UpdateDeviceFirmwareRequest(request);
                var apiResponse = ZWaveService.GetZWaveDeviceFirmwareUpdateStatusAsync(jsonRequest.DeviceRef).Result;

                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                if (!string.IsNullOrWhiteSpace(apiResponse.Log)) {
                    var sb = new StringBuilder();

                    // The log is split on CRLF only, each line becoming one table row, e.g.
                    // "a\r\nb" gives two rows.
                    foreach (var logLine in apiResponse.Log.Split(new string[] { "\r\n" }, StringSplitOptions.None))
                        sb.AppendLine($"<tr><td>{logLine}</td></tr>");

                    // set_html replaces the whole table body, so every poll renders the full log
                    // again.
                    pageActions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step4-log-table-body", null));
                }

                if (!apiResponse.IsRunning) {
                    // Process done

                    if (!apiResponse.Success) {
                        // Failed update
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Firmware update FAILED. Please try again. Message - " + apiResponse.Response));
                    }
                    else {
                        // Successful update
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Firmware update SUCCEEDED. " + apiResponse.Response));
                    }

                    // Both outcomes move the stepper on to the summary step after setting its
                    // text.
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper", null));
                }
                else {
                    // While the update runs, the unchanged request is sent back to this handler,
                    // keeping the loop going.
                    pageActions.Add(new CallbackPageAction(jsonRequest.ToJson(), 2000));
                }

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex) {
                Logging.Log(ex);
                throw;
            }
        }

        private JsonResponse Abort(JsonRequest request) {
            try {
                var jsonRequest = new UpdateDeviceFirmwareRequest(request);
                // The abort call is started but not awaited, so its result and errors are not seen
                // here.
                ZWaveService.ZWaveAbortDeviceFirmwareUpdateAsync(jsonRequest.DeviceRef);
                // "ok" is returned whatever the abort outcome.
                return new JsonResponse(request, "ok");
            }
            catch (Exception ex) {
                Console.WriteLine(ex);
                throw;
            }
        }
    }

    /// <summary>
    /// Typed view over a JsonRequest's keyed data for the firmware handlers.
    /// </summary>
    public class UpdateDeviceFirmwareRequest : JsonRequest {
        protected const string FirmwareFileNameKey = "firmware-file-name";
        protected const string DeviceRefKey = "ref";

        public string FirmwareFileName {
            get => Get(FirmwareFileNameKey);
            private set => Put(FirmwareFileNameKey, value);
        }

        /// <summary>
        /// Kept as a string because the service methods take the device ref as a string.
        /// </summary>
        public string DeviceRef {
            get => Get(DeviceRefKey);
            private set => Put(DeviceRefKey, value);
        }

        public UpdateDeviceFirmwareRequest(JsonRequest request) : base(request) {
            // Every handler builds this first, so a request without "ref" fails with
            // KeyNotFoundException, which is logged and rethrown.
            if (!request.Contains(DeviceRefKey))
                throw new KeyNotFoundException($"{DeviceRefKey} key not found in data");
        }

        public int GetDeviceRef() {
            // Convert.ToInt32 throws FormatException on non-numeric text.
            return Convert.ToInt32(Get(DeviceRefKey));
        }
    }
}
