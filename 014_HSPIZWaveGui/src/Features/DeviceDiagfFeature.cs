namespace HSPI_ZWaveGui.Features
{
    using System;
    using System.Collections.Generic;
    using System.Text;

    using global::HomeSeer.PluginSdk.Features;
    using global::HomeSeer.PluginSdk.Features.Responses;
    using global::HomeSeer.PluginSdk.Features.Responses.PageActions;

    using global::HSPI_ZWaveGui.Model.Data;
    using global::HSPI_ZWaveGui.Model.Data.Api;
    using global::HSPI_ZWaveGui.Model.ZWave;
    using global::HSPI_ZWaveGui.Util;

    using global::QuareVio;

    using JsonResponse = global::HomeSeer.PluginSdk.Features.Responses.JsonResponse;

    /// <summary>
    /// Page that starts a diagnostic function on one device and polls its status every 2000 ms
    /// until it stops, then fills the summary step with the outcome.
    /// </summary>
    public class DeviceDiagfFeature : AbstractFeaturePage
    {
        /// <summary> Backing field for the file name of this page. </summary>
        public override string FileName { get; set; } = "device-diag.html";

        /// <summary> Backing field for the title of this page. Displayed at the top of the page and used for navigation. </summary>
        public override string Title { get; set; } = "Device Diagnostics";

        const string StartFuncKey = "start-func";
        const string GetFuncStatusKey = "get-func-status";
        const string AbortFuncKey = "abort-func";

        IZWaveDataApi ZWaveService => ZWaveDataService.GetInstance().ZWaveService;

        public DeviceDiagfFeature()
        {
            // The keys registered here must match the request names the page sends; the status key
            // is also written back into the callback payload so that polling reaches GetStatus.
            RegisterRequestCallback(StartFuncKey, this.StartSelectedFunction);
            RegisterRequestCallback(GetFuncStatusKey, this.GetStatus);
            RegisterRequestCallback(AbortFuncKey, this.Abort);
        }

        /// <summary>
        /// Starts the chosen function on the chosen device. A non-blank Response from the service
        /// means the start failed; a blank one means it is running and polling should begin.
        /// </summary>
        private JsonResponse StartSelectedFunction(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // grab the data
                var deviceDiagnosticRequest = new DeviceDiagnosticRequest(request);

                // start the device diagnostic function
                var apiResponse = this.ZWaveService.ZWaveStartDeviceDiagFunctionAsync(
                    deviceDiagnosticRequest.DeviceDiagnostic,
                    deviceDiagnosticRequest.DeviceRef).Result;

                // check the response for a start error
                if (!string.IsNullOrWhiteSpace(apiResponse.Response))
                {
                    pageActions.Add(
                        new FeaturePageAction("set_text", "#step5-summary-txt", $"Device diagnostic function FAILED. Please try again. - {apiResponse.Response}"));
                    // Jumps straight to step 5, the summary, so the user sees the failure without
                    // passing through the log step.
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("show", "#step4-log"));
                    // Reuses the same request data with the request name switched, so the poll
                    // carries the same device-diag and ref values that DeviceDiagnosticRequest
                    // requires.
                    deviceDiagnosticRequest.Request = GetFuncStatusKey;
                    // The callback fires after 2000 ms and sends the payload back as a new request
                    // to this page.
                    pageActions.Add(new FeaturePageAction("callback", "2000", deviceDiagnosticRequest.ToJson()));
                }

                response.PageActions = pageActions;

                return response;
            }
            catch (Exception e)
            {
                // The exception is logged and then rethrown, so the caller still receives the
                // failure and does not get a half-built response.
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// One poll cycle. The whole log is re-rendered on every call, so the service is expected
        /// to return the full log each time rather than only new lines.
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request)
        {
            try
            {
                // grab the data
                var deviceDiagnosticRequest = new DeviceDiagnosticRequest(request);

                // grab the status
                var apiResponse = this.ZWaveService.GetZWaveDeviceDiagStatusAsync(
                    deviceDiagnosticRequest.DeviceDiagnostic,
                    deviceDiagnosticRequest.DeviceRef).Result;
                var pageActions = new List<FeaturePageAction>();

                var response = new PageActionResponse(request);

                // check for log
                if (!string.IsNullOrWhiteSpace(apiResponse.Log))
                {
                    var txt = new StringBuilder();
                    // Splits only on CRLF; a log that uses bare LF stays in one row. Lines are
                    // HTML-encoded before being inserted.
                    foreach (var line in apiResponse.Log.Split(new[] { "\r\n"}, StringSplitOptions.None))
                    {
                        txt.AppendLine($"<tr><td>{System.Net.WebUtility.HtmlEncode(line)}</td></tr>");
                    }

                    pageActions.Add(new FeaturePageAction("set_html", "tbody.function-log", txt.ToString()));
                    // Scrolls the log to the bottom after each refresh so the newest line stays
                    // visible.
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step4-log-table-body"));
                }

                // check if the process is still going
                if (!apiResponse.IsRunning)
                {
                    // check the result
                    if (!apiResponse.Success)
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", $"Device diagnostic function FAILED. Please try again. Message - {apiResponse.Response}"));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Device diagnostic function SUCCEEDED."));
                    }

                    // move to summary step
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    // While the function is still running, schedules the next poll 2000 ms later.
                    // Polling stops only once IsRunning becomes false or an exception is thrown.
                    pageActions.Add(new CallbackPageAction(deviceDiagnosticRequest.ToJson(), 2000));
                }

                response.PageActions = pageActions;

                return response;
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        private JsonResponse Abort(JsonRequest request)
        {
            try
            {
                // The returned task is not awaited, so "ok" only means the abort was requested,
                // not that it completed, and a fault inside the task is not caught here.
                this.ZWaveService.ZWaveAbortDeviceDiagProcessAsync();

                return new JsonResponse(request, "ok");
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
        }
    }

    /// <summary>
    /// Request wrapper for the diagnostics page; constructing it fails unless both the function
    /// name and the device ref are present.
    /// </summary>
    public class DeviceDiagnosticRequest : JsonRequest
    {
        /// <summary> The device diagnostic key </summary>
        protected const string DeviceDiagnosticKey = "device-diag";

        /// <summary> The device ref key </summary>
        protected const string DeviceRefKey = "ref";

        /// <summary> Gets the device diagnostic function name. </summary>
        /// <value> Gets the device diagnostic function name. </value>
        public string DeviceDiagnostic
        {
            get => this.Get(DeviceDiagnosticKey);

            private set => this.Put(DeviceDiagnosticKey, value);
        }

        /// <summary> Gets the device ref. </summary>
        /// <value> Gets the device ref. </value>
        public string DeviceRef
        {
            get => this.Get(DeviceRefKey);

            private set => this.Put(DeviceRefKey, value);
        }

        /// <summary> Initializes a new instance of the DeviceDiagnosticRequest class. </summary>
        /// <param name="request"> The request. </param>
        public DeviceDiagnosticRequest(JsonRequest request)
            : base(request)
        {
            // A missing key throws KeyNotFoundException. The page handlers log it and rethrow, so
            // the request fails instead of calling the service with null values.
            if (!request.Contains(DeviceDiagnosticKey))
            {
                throw new KeyNotFoundException("device-diag key not found in data");
            }
            if (!request.Contains(DeviceRefKey))
            {
                throw new KeyNotFoundException("ref key not found in data");
            }
        }
    }
}
