/*
 * Runs a stepped page for including a Z-Wave device, where each request key registered in the
 * constructor maps to a handler that answers with page actions for the page to carry out.
 * load-page checks that a target interface exists. start-include begins the add on that interface
 * and schedules get-include-status, which renders the status log and reschedules itself until the
 * process stops running, then reads the result and fills the name and ref inputs. config-device
 * writes the entered name and locations to that device and its features, and abort-include asks
 * the service to stop. The service and the target interface are looked up again from their shared
 * instances on every access instead of being held.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using QuareVio;

namespace HSPI_ZWaveGui.Features
{
    public class AddDeviceFeature : AbstractFeaturePage
    {
        /// <summary>
        /// Request names the page posts; each must equal the name the page sends for its handler to
        /// be chosen, and get-include-status is also reused when building the polling requests
        /// below.
        /// </summary>
        private const string LoadPageKey = "load-page";
        private const string StartIncludeKey = "start-include";
        private const string AbortIncludeKey = "abort-include";
        private const string GetIncludeStatusKey = "get-include-status";
        private const string ConfigureDeviceKey = "config-device";

        /// <summary>
        /// Used to read and update devices; it must be set before get-include-status reaches a
        /// success or config-device runs, since both dereference it directly.
        /// </summary>
        public IAddDeviceHost PluginHost { get; set; }

        public override string Title { get; set; } = "Add Device";
        public override string FileName { get; set; } = "add-device.html";

        /// <summary>
        /// Both are read anew on each use, so a change of the shared target interface is seen by
        /// the next request; SelectedInterface can be null, which LoadPage checks.
        /// </summary>
        private Model.Data.Api.IZWaveDataApi ZWaveService => Model.Data.ZWaveDataService.GetInstance().ZWaveService;
        private Model.ZWave.ZwaveInterface SelectedInterface => Model.Data.ZWaveInterfaceDataStore.GetInstance().TargetInterface;

        public AddDeviceFeature()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartIncludeKey, StartInclude);
            RegisterRequestCallback(AbortIncludeKey, Abort);
            RegisterRequestCallback(GetIncludeStatusKey, GetStatus);
            RegisterRequestCallback(ConfigureDeviceKey, ConfigureDevice);
        }

        private JsonResponse LoadPage(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();

                // Without a target interface the stepper content is hidden and an alert is shown
                // in its place, so the include steps are not offered.
                if (null == SelectedInterface)
                {
                    // No interface
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content"));
                    pageActions.Add(new FeaturePageAction("set_text", "#alert-message",
                        "No Z-Wave interfaces detected. Please check the Z-Wave Service and try again."));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message"));
                    return new PageActionResponse(request) { PageActions = pageActions };
                }

                pageActions.Add(new FeaturePageAction("show", "#stepper-content"));
                // The interface object is interpolated through its ToString text to name the
                // controller in the intro.
                pageActions.Add(new FeaturePageAction("set_text", "#step1-intro-text",
                    $"Tap CONTINUE to start the process to include a Z-Wave device using the {SelectedInterface} Z-Wave controller interface."));
                return new PageActionResponse(request) { PageActions = pageActions };
            }
            catch (Exception ex)
            {
                Logging.Log(ex);
                throw;
            }
        }

        private JsonResponse StartInclude(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // Blocks on the async call through .Result; a faulted task throws
                // AggregateException, which the catch logs and rethrows.
                var startResult = ZWaveService.ZWaveStartAddAsync(SelectedInterface.Unique).Result;

                // A non-blank Response means the start failed: its text is appended to the message
                // and the stepper jumps to step 5, whose summary text is set, with no polling
                // started.
                if (!string.IsNullOrWhiteSpace(startResult.Response))
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt",
                        "Include process did not start for an unknown reason. Please try again. - " + startResult.Response));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                }
                else
                {
                    // Show the log
                    pageActions.Add(new FeaturePageAction("show", "#step2-log"));
                    // Request status
                    var jsonReq = new JsonRequest { Request = GetIncludeStatusKey };
                    // First poll: the page is told to post get-include-status, with "2000" as the
                    // action's second argument, which starts the GetStatus loop.
                    pageActions.Add(new FeaturePageAction("callback", "2000", jsonReq.ToJson()));
                }

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex)
            {
                Logging.Log(ex);
                throw;
            }
        }

        private JsonResponse GetStatus(JsonRequest request)
        {
            try
            {
                // Convert.ToBoolean accepts "True" or "False" in any letter case and turns null
                // into false, so a missing answer counts as finished; any other text throws
                // FormatException.
                var isRunning = Convert.ToBoolean(ZWaveService.ZWaveProcessIsRunningAsync().Result.Response);

                var statusResult = ZWaveService.GetZWaveStatusAsync().Result;
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // Blank status leaves the log as it is; otherwise each CRLF-separated line becomes
                // one row, e.g. "Start\r\nDone" gives <tr><td>Start</td></tr> and
                // <tr><td>Done</td></tr>, sent together as the tbody HTML and followed by a scroll
                // action.
                if (!string.IsNullOrWhiteSpace(statusResult.Response))
                {
                    // New status
                    var sb = new StringBuilder();
                    var statusLines = statusResult.Response.Split(new[] { "\r\n" }, StringSplitOptions.None);
                    foreach (var line in statusLines)
                    {
                        sb.AppendLine($"<tr><td>{line}</td></tr>");
                    }

                    pageActions.Add(new FeaturePageAction("set_html", "tbody.include-log", sb.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step2-log-table-body"));
                }

                if (!isRunning)
                {
                    // Complete, get result
                    var processSuccess = false;
                    // Stays -1 only on the failure path, where it is never shown.
                    var deviceRef = -1;
                    try
                    {
                        var addResult = ZWaveService.GetZWaveProcessResultAsync(SelectedInterface.Unique).Result;
                        processSuccess = Convert.ToBoolean(addResult.Response);
                        deviceRef = Convert.ToInt32(addResult.rootref);
                    }
                    catch (Exception ex)
                    {
                        Logging.Log(ex);
                        // Needed because processSuccess is assigned before rootref is converted;
                        // if Convert.ToInt32 throws there, the success branch would otherwise run
                        // with deviceRef still -1.
                        processSuccess = false;
                    }

                    if (!processSuccess)
                    {
                        // The stepper jumps straight to step 5 with a failure message, skipping
                        // the naming step.
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt",
                        "Include process FAILED for an unknown reason. Please try again."));
                        pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                    }
                    else
                    {
                        // Set summary
                        pageActions.Add(new FeaturePageAction("set_text", "#step3-summary-txt",
                            $"Include process SUCCEEDED adding device {deviceRef}."));

                        // Populate device name
                        var device = PluginHost.GetDeviceWithFeaturesByRef(deviceRef);
                        // The device's current name prefills #devicename-input and its ref goes
                        // into #device-ref, the value config-device later converts as DeviceRef.
                        var deviceName = device.Name;

                        pageActions.Add(new FeaturePageAction("set_value", "#devicename-input", deviceName));
                        pageActions.Add(new FeaturePageAction("set_value", "#device-ref", deviceRef.ToString()));

                        // Moves on to the naming step with the ref the page will post back.
                        pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                    }
                }
                else
                {
                    // Request status again
                    var jsonReq = new JsonRequest { Request = GetIncludeStatusKey };
                    // Still running: schedule another get-include-status, passing 2000 to
                    // CallbackPageAction, so polling repeats until the service reports the process
                    // stopped.
                    pageActions.Add(new CallbackPageAction(jsonReq.ToJson(), 2000));
                }

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex)
            {
                Logging.Log(ex);
                throw;
            }
        }

        private JsonResponse ConfigureDevice(JsonRequest request)
        {
            try
            {

                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);
                var req = new ConfigureDeviceJsonRequest(request);

                // Name & Location to add device root
                var deviceValues = new Dictionary<EProperty, object>();
                // The root device receives the name and both locations in one update.
                deviceValues.Add(EProperty.Name, req.DeviceName);
                deviceValues.Add(EProperty.Location, req.DeviceLocation1);
                deviceValues.Add(EProperty.Location2, req.DeviceLocation2);

                // DeviceRef goes through Convert.ToInt32: non-numeric text throws FormatException
                // and a null value gives 0.
                var deviceToConfigure = PluginHost.GetDeviceWithFeaturesByRef(Convert.ToInt32(req.DeviceRef));
                var configuredDevice = PluginHost.UpdateDeviceByRef(deviceToConfigure.Ref, deviceValues);

                // Location to features
                deviceValues = new Dictionary<EProperty, object>();
                // A fresh dictionary without Name, so each feature keeps its own name but takes
                // the device's two locations.
                deviceValues.Add(EProperty.Location, req.DeviceLocation1);
                deviceValues.Add(EProperty.Location2, req.DeviceLocation2);

                // Iterates the features of the device as fetched before the update; the update's
                // returned device is used only for the summary's name and ref.
                foreach (var feature in deviceToConfigure.Features)
                {
                    PluginHost.UpdateFeatureByRef(feature.Ref, deviceValues);
                }


                pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt",
                    $"Include process SUCCEEDED adding device {configuredDevice.Name} ({configuredDevice.Ref})."));
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                throw;
            }
        }

        private JsonResponse Abort(JsonRequest request)
        {
            try
            {
                // The returned task is not awaited, so "ok" is sent as soon as the call returns.
                ZWaveService.ZWaveAbortProcessAsync();
                return new JsonResponse(request, "ok");
            }
            catch (Exception ex)
            {
                Logging.Log(ex);
                throw;
            }
        }
    }
}
