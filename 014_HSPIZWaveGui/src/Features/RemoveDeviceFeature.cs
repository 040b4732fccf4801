/*
 * Runs the Remove Device page as a stepper driven by named request callbacks. LoadPage checks the
 * shared interface store for a target controller and either shows the stepper or an alert.
 * StartExclude asks the Z-Wave service to begin exclusion on that interface and schedules a status
 * callback. GetStatus then polls every 2000, rewriting the log table and either rescheduling
 * itself or moving to the summary step with the process result. Every service call blocks on its
 * task's Result.
 */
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

    using global::QuareVio;

    using JsonResponse = global::HomeSeer.PluginSdk.Features.Responses.JsonResponse;

    public class RemoveDeviceFeature : AbstractFeaturePage
    {
        /// <summary> Backing field for the file name of this page. </summary>
        public override string FileName { get; set; } = "remove-device.html";

        /// <summary> Backing field for the title of this page. Displayed at the top of the page and used for navigation. </summary>
        public override string Title { get; set; } = "Remove Device";

        private const string LoadPageKey = "load-page";

        private const string StartExcludeKey = "start-exclude";

        /// <summary>
        /// Besides registering GetStatus, this key is written into each callback JSON, so the page
        /// posting it back is what keeps the polling loop going.
        /// </summary>
        private const string GetExcludeStatusKey = "get-exclude-status";

        private const string AbortExcludeKey = "abort-exclude";

        /// <summary>
        /// Resolved from the singleton on every access rather than cached.
        /// </summary>
        IZWaveDataApi ZWaveService => ZWaveDataService.GetInstance().ZWaveService;

        /// <summary>
        /// Read fresh from the shared store on each access, so each handler sees whatever interface
        /// is current at that moment; null means no interface is available.
        /// </summary>
        ZwaveInterface SelectedInterface => ZWaveInterfaceDataStore.GetInstance().TargetInterface;

        public RemoveDeviceFeature()
        {
            RegisterRequestCallback(LoadPageKey, this.LoadPage);
            RegisterRequestCallback(StartExcludeKey, this.StartExclude);
            RegisterRequestCallback(GetExcludeStatusKey, this.GetStatus);
            RegisterRequestCallback(AbortExcludeKey, this.Abort);
        }

        /// <summary>
        /// Returns early with only the hide and alert actions when there is no target interface, so
        /// the intro text is never set in that case.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();

                // check if there is no z-wave interface
                if (this.SelectedInterface == null)
                {
                    // hide and error
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content"));

                    pageActions.Add(
                        new FeaturePageAction(
                            "set_text",
                            "#alert-message",
                            "No Z-Wave interfaces detected. Please check the Z-Wave Service and try again."));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message"));

                    // finish loading the page
                    return new PageActionResponse(request) { PageActions = pageActions };
                }

                // make sure the stepper is shown
                pageActions.Add(new FeaturePageAction("show", "#stepper-content"));
                // The interface is placed in the text through its string conversion.
                pageActions.Add(
                    new FeaturePageAction(
                        "set_text",
                        "#step1-intro-text",
                        $"Tap CONTINUE to start the process to exclude a Z-Wave device using the {this.SelectedInterface} Z-Wave controller interface."));

                return new PageActionResponse(request) { PageActions = pageActions };
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Needs a target interface; without one the Unique access throws, and the catch logs and
        /// rethrows.
        /// </summary>
        private JsonResponse StartExclude(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // start the Network function
                var apiResponse = this.ZWaveService.ZWaveStartRemoveAsync(this.SelectedInterface.Unique).Result;

                // check the response for a start error
                if (!string.IsNullOrWhiteSpace(apiResponse.Response))
                {
                    // A non-blank Response from the start call is treated as the start error; an
                    // empty one means exclusion began.
                    pageActions.Add(
                        new FeaturePageAction(
                            "set_text",
                            "#step5-summary-txt",
                            $"Exclude process did not start for an unknown reason. Please try again. - {apiResponse.Response}"));
                    // Jumps the stepper directly to step 3 with the failure text already set.
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "3"));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("show", "#step2-log"));
                    // The callback carries only the request key and no interface id, so GetStatus
                    // re-reads SelectedInterface itself.
                    var callback = new JsonRequest { Request = GetExcludeStatusKey };
                    pageActions.Add(new FeaturePageAction("callback", "2000", callback.ToJson()));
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

        private JsonResponse GetStatus(JsonRequest request)
        {
            try
            {
                // Convert.ToBoolean accepts "True" or "False" in any case and maps null to false;
                // any other text throws FormatException, which the outer catch logs and rethrows.
                var isRunning = Convert.ToBoolean(this.ZWaveService.ZWaveProcessIsRunningAsync().Result.Response);
                var statusResponse = this.ZWaveService.GetZWaveStatusAsync().Result;
                var pageActions = new List<FeaturePageAction>();

                var response = new PageActionResponse(request);

                // check for log
                if (!string.IsNullOrWhiteSpace(statusResponse.Response))
                {
                    var txt = new StringBuilder();
                    // Splits only on CRLF, and each line becomes one table row.
                    foreach (var line in statusResponse.Response.Split(new[] { "\r\n"}, StringSplitOptions.None))
                    {
                        txt.AppendLine($"<tr><td>{line}</td></tr>");
                    }

                    // set_html replaces the whole table body on each poll, so the service's full
                    // log text is sent every time.
                    pageActions.Add(new FeaturePageAction("set_html", "tbody.exclude-log", txt.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step2-log-table-body"));
                }

                // check if the process is still going
                if (!isRunning)
                {
                    // Defaults to failure so that any exception while fetching or parsing the
                    // result still leads to the summary step with the FAILED text.
                    var result = false;

                    // check the result
                    try
                    {
                        result = Convert.ToBoolean(this.ZWaveService.GetZWaveProcessResultAsync(this.SelectedInterface.Unique).Result.Response);
                    }
                    catch (Exception e)
                    {
                        Logging.Log(e);
                        result = false;
                    }

                    // move to summary step
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));

                    if (!result)
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Exclude process FAILED for an unknown reason. Please try again."));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Exclude process SUCCEEDED removing device."));
                    }
                }
                else
                {
                    // While the process runs, the same status request is rescheduled, repeating
                    // until the running flag reads false.
                    var callback = new JsonRequest { Request = GetExcludeStatusKey };
                    pageActions.Add(new CallbackPageAction(callback.ToJson(), 2000));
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
                // The returned task is not awaited, so "ok" goes back without waiting for the
                // abort, and only exceptions thrown before the task is returned reach the catch.
                this.ZWaveService.ZWaveAbortProcessAsync();

                return new JsonResponse(request, "ok");
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }
    }
}
