/*
 * Serves the advanced controller functions page as JSON request handlers that answer with page
 * actions, moving a client-side stepper through choosing, starting and watching a controller
 * operation on the selected Z-Wave interface. The constructor binds each request key to a handler.
 * LoadPage fills step one, GetBackupFileName and GetRestoreFileList fill step two, and the Start
 * handlers launch a general function, a backup, a restore or a data reset through the Z-Wave
 * service. A start that succeeds shows the log step and schedules a callback to GetStatus with a
 * delay of 2000, and GetStatus keeps rescheduling itself that way until the work ends, then sets
 * the summary text and advances the stepper. Most service calls block on the task's Result, and
 * every handler reports an exception and rethrows it.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWaveGui.Model.Data;
using HSPI_ZWaveGui.Model.Data.Api;
using HSPI_ZWaveGui.Model.ZWave;
using Newtonsoft.Json;
using QuareVio;
using JsonResponse = HomeSeer.PluginSdk.Features.Responses.JsonResponse;

namespace HSPI_ZWaveGui.Features
{
    /// <summary>
    /// Its handlers are private and can be reached only through the request keys registered in the
    /// constructor.
    /// </summary>
    public class AdvancedControllerFunctionsFeatures : AbstractFeaturePage
    {
        /// <summary>
        /// Request keys the page sends. GetFuncStatusKey is also placed inside callback actions, so
        /// the page sends it back to poll GetStatus.
        /// </summary>
        private const string LoadPageKey = "load-page";
        private const string StartFuncKey = "start-func";
        private const string GetFuncStatusKey = "get-func-status";
        private const string AbortFuncKey = "abort-func";

        /// <summary>
        /// Keys for the backup, restore and data reset paths: two fill step two of the stepper and
        /// three start an operation.
        /// </summary>
        private const string GetDefaultBackupFileNameKey = "get-backup-file-name";
        private const string GetRestoreFileListKey = "get-restore-files";
        private const string StartBackupKey = "start-backup";
        private const string StartRestoreKey = "start-restore";
        private const string StartDataResetKey = "start-data-reset";

        /// <summary>
        /// Gets the <see cref="IZWaveDataApi"/>.
        /// </summary>
        private IZWaveDataApi ZWaveService => ZWaveDataService.GetInstance().ZWaveService;
        
        /// <summary>
        /// Gets the selected z-wave interface.
        /// </summary>
        private ZwaveInterface SelectedInterface => ZWaveInterfaceDataStore.GetInstance().TargetInterface;
        
        /// <inheritdoc />
        public override string Title { get; set; } = "Advanced Functions";

        /// <inheritdoc />
        public override string FileName { get; set; } = "adv-controller-functions.html";

        /// <summary>
        /// Initializes a new instance of the <see cref="AdvancedControllerFunctionsFeatures"/> class.
        /// </summary>
        public AdvancedControllerFunctionsFeatures()
        {
            // Each key maps to exactly one handler here, so a new key needs both a constant and a
            // registration.
            RegisterRequestCallback(LoadPageKey, LoadPage);

            RegisterRequestCallback(StartFuncKey, StartSelectedFunction);
            RegisterRequestCallback(GetFuncStatusKey, GetStatus);
            RegisterRequestCallback(AbortFuncKey, Abort);

            RegisterRequestCallback(GetDefaultBackupFileNameKey, GetBackupFileName);
            RegisterRequestCallback(GetRestoreFileListKey, GetRestoreFileList);
            RegisterRequestCallback(StartBackupKey, StartBackup);
            RegisterRequestCallback(StartRestoreKey, StartRestore);
            RegisterRequestCallback(StartDataResetKey, StartDataReset);
        }

        /// <summary>
        /// Builds step one. With no selected interface it hides the stepper and shows the alert,
        /// then returns early, so the stepper stays hidden and the other handlers, which read
        /// SelectedInterface.Unique, are not offered.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                // SelectedInterface is read from the data store on each access, so this check and
                // the text below each look up the current target interface.
                if (SelectedInterface == null)
                {
                    actions.Add(new FeaturePageAction("hide", "#stepper-content"));
                    actions.Add(new FeaturePageAction("set_text", "#alert-message", "No Z-Wave interfaces detected. Please check the Z-Wave Service and try again."));
                    actions.Add(new FeaturePageAction("show", "#alert-message"));
                    return new PageActionResponse(request) { PageActions = actions };
                }
                actions.Add(new FeaturePageAction("show", "#stepper-content"));
                // The interface is shown through its string form inside the intro text.
                actions.Add(new FeaturePageAction("set_text", "#step1-intro-text", $"Tap CONTINUE to start the process to run an advanced controller function using the {SelectedInterface} Z-Wave controller interface."));

                return new PageActionResponse(request) { PageActions = actions };
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Asks the service for a default backup file name on the selected interface, puts it in
        /// the backup input, and shows the backup form as step two. It assumes an interface is
        /// selected.
        /// </summary>
        private JsonResponse GetBackupFileName(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // The file name argument is empty because this call only asks for a name.
                var defaultFileNameResponse = ZWaveService.ZWaveBackupRestoreMethodAsync( "GetDefaultFileName", 
                    SelectedInterface.Unique,"").Result;

                // A blank name is thrown as an exception, which the catch below logs and rethrows,
                // so the page receives no actions for step two.
                if (string.IsNullOrWhiteSpace(defaultFileNameResponse.Response))
                {
                    //Should have a non empty default file name..or an exception
                    throw new Exception("Did not receive a default file name from the selected interface. Please check the interface and try again.");
                }

                actions.Add(new SetValuePageAction("#backup-input", defaultFileNameResponse.Response));

                actions.Add(new ShowPageAction("#step2-backup"));
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "2"));

                response.PageActions = actions;
                return response;
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Fills the restore file select list from the service's file list and shows the restore
        /// form as step two. It assumes an interface is selected.
        /// </summary>
        private JsonResponse GetRestoreFileList(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var fileListResponse = ZWaveService.ZWaveBackupRestoreMethodAsync("GetFileList",
                    SelectedInterface.Unique, "").Result;

                // A blank list throws, so an interface with no restore files never reaches step
                // two.
                if (string.IsNullOrWhiteSpace(fileListResponse.Response))
                {
                    //Should have a non empty file list..or an exception
                    throw new Exception("Did not find any files that can be used for restore. Please check the interface and file system and try again.");
                }

                // The service answer is treated as comma-separated. Example: "[one,two]" splits
                // into "[one" and "two]", and the trim below turns these into one and two. Spaces
                // are kept, so " two]" becomes " two".
                var fileNames = fileListResponse.Response.Split(',');

                if (fileNames.Length == 0)
                {
                    //Should have at least one file name..or an exception
                    throw new Exception("Did not find any files (parsing) that can be used for restore. Please check the interface and file system and try again.");
                }

                // The first option is disabled and preselected, so the list starts with no real
                // file chosen.
                var options = new System.Text.StringBuilder(@"<option value=""-1"" disabled selected>Choose a backup file</option>");

                foreach (var fileName in fileNames)
                {
                    var sanitizeName = fileName.Trim('[', ']');
                    // The trimmed name is used as both the option value and its label.
                    options.AppendLine(@"<option value=""" + sanitizeName + @""">" +sanitizeName+ "</option>");
                }

                actions.Add(new SetHtmlPageAction("#restore-file-sl",options.ToString()));
                // Sent after the HTML replacement, so the reset acts on the new options.
                actions.Add(new FeaturePageAction("reset_select_list", "#restore-file-sl"));

                actions.Add(new ShowPageAction("#step2-restore"));
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "2"));

                response.PageActions = actions;
                return response;
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Starts the controller function named in the request on the selected interface. The
        /// service signals success with an empty response, and any text is taken as an error.
        /// </summary>
        private JsonResponse StartSelectedFunction(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // Reads the function choice out of the incoming request data.
                var functionRequest = new StartControllerFunctionRequest(request);

                var zWaveResponse = ZWaveService.ZWaveStartFunctionAsync(functionRequest.ControllerFunction, SelectedInterface.Unique).Result;

                if (!string.IsNullOrWhiteSpace(zWaveResponse.Response))
                {
                    //message was not empty - it should be on success..regardless we hit an error so bail
                    actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt","Controller Function did not start for an unknown reason. Please try again. - " + zWaveResponse.Response));
                    // On an error the stepper jumps straight to step 4 with the service text in
                    // the summary, and no status polling is scheduled.
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
                }
                else
                {
                    //No response so the method worked..jump to next step
                    actions.Add(new FeaturePageAction("show", "#step3-log"));

                    // This callback carries only the status key and no calling-func, so GetStatus
                    // takes its general process branch.
                    var statusRequest = new JsonRequest {Request = GetFuncStatusKey};
                    actions.Add(new FeaturePageAction("callback", "2000", statusRequest.ToJson()));

                }


                response.PageActions = actions;
                return response;
            }

            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Starts a backup on the selected interface to the file named in the request, using the
        /// same empty-means-success rule and the same polling setup as StartSelectedFunction.
        /// </summary>
        private JsonResponse StartBackup(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                // Reads the target file name out of the incoming request data.
                var backupRequest = new StartBackupRestoreRequest(request);

                var zWaveResponse = ZWaveService.ZWaveBackupRestoreMethodAsync("StartBackup", SelectedInterface.Unique, backupRequest.FileName).Result;

                if (!string.IsNullOrWhiteSpace(zWaveResponse.Response))
                {
                    //message was not empty - it should be on success..regardless we hit an error so bail
                    actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function did not start for an unknown reason. Please try again. - " + zWaveResponse.Response));
                    // A non-empty answer means the backup did not start, so step 4 is shown with
                    // that text.
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
                }
                else
                {
                    //No response so the method worked..jump to next step
                    actions.Add(new FeaturePageAction("show", "#step3-log"));

                    var statusRequest = new JsonRequest { Request = GetFuncStatusKey };
                    // Progress of a backup is polled through the general process branch of
                    // GetStatus.
                    actions.Add(new FeaturePageAction("callback", "2000", statusRequest.ToJson()));

                }


                response.PageActions = actions;
                return response;
            }

            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Starts a restore from the file named in the request, with the same empty-means-success
        /// rule and polling as StartBackup.
        /// </summary>
        private JsonResponse StartRestore(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var backupRequest = new StartBackupRestoreRequest(request);

                // The restore goes through the same backup/restore service method as the backup,
                // with only the method name changed.
                var zWaveResponse = ZWaveService.ZWaveBackupRestoreMethodAsync("StartRestore", SelectedInterface.Unique, backupRequest.FileName).Result;

                if (!string.IsNullOrWhiteSpace(zWaveResponse.Response))
                {
                    //message was not empty - it should be on success..regardless we hit an error so bail
                    actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function did not start for an unknown reason. Please try again. - " + zWaveResponse.Response));
                    // A non-empty answer means the restore did not start, so step 4 is shown with
                    // that text.
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
                }
                else
                {
                    //No response so the method worked..jump to next step
                    actions.Add(new FeaturePageAction("show", "#step3-log"));

                    var statusRequest = new JsonRequest { Request = GetFuncStatusKey };
                    actions.Add(new FeaturePageAction("callback", "2000", statusRequest.ToJson()));

                }


                response.PageActions = actions;
                return response;
            }

            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Starts a reset of the Z-Wave data on the selected interface. Its polling callback is
        /// tagged so that GetStatus follows reset status instead of the general process status.
        /// </summary>
        private JsonResponse StartDataReset(JsonRequest request)
        {
            try
            {
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

               
                // No file name is passed, and the empty-response rule is the same as for the other
                // starts.
                var zWaveResponse = ZWaveService.ZWaveDataResetMethodAsync("StartDataReset", SelectedInterface.Unique).Result;

                if (!string.IsNullOrWhiteSpace(zWaveResponse.Response))
                {
                    //message was not empty - it should be on success..regardless we hit an error so bail
                    actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function did not start for an unknown reason. Please try again. - " + zWaveResponse.Response));
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
                }
                else
                {
                    //No response so the method worked..jump to next step
                    actions.Add(new FeaturePageAction("show", "#step3-log"));

                    // The calling-func value "data-reset" sends the next GetStatus call into its
                    // data reset branch, which reads reset status and interface availability.
                    var statusRequest = new GenericJsonData();
                    statusRequest.Put("request", GetFuncStatusKey);
                    statusRequest.Put("calling-func", "data-reset");

                    // The same callback is rebuilt in each pending case of GetStatus, so the tag
                    // stays on every poll until the reset finishes.
                    actions.Add(new CallbackPageAction(new JsonRequest(statusRequest).ToJson(),2000));

                }


                response.PageActions = actions;
                return response;
            }

            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Reports progress for a running operation and either schedules another poll after a delay
        /// of 2000 or writes the final summary and advances the stepper. Each call builds a fresh
        /// log, so set_html replaces the whole table body with the rows built in this call.
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request)
        {
            try
            {
                var isRunning = false;
                Model.Data.JsonResponse zWaveMethodResponse = null;
                var actions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);
                var sb = new System.Text.StringBuilder();

                // Only a request tagged "data-reset" is handled in this branch. Any other
                // calling-func value adds no actions, so no further poll is scheduled.
                if (request.Contains("calling-func"))
                {
                    if (request.Get("calling-func") == "data-reset")
                    {
                        sb.AppendLine("<tr><td>Resetting Z-Wave database</td></tr>");

                        try
                        {
                            // Convert.ToBoolean accepts "true" or "false" in any case and returns
                            // false for null. Other text, or a failed service call, throws into
                            // the catch below.
                            isRunning = Convert.ToBoolean(ZWaveService.ZWaveDataResetMethodAsync("GetResetStatus", SelectedInterface.Unique).Result.Response);
                        }
                        catch (Exception)
                        {
                            // A failure here is treated as still running, and a restart line is
                            // logged, so polling goes on.
                            isRunning = true;
                            sb.AppendLine("<tr><td>Restarting Z-Wave plugin</td></tr>");
                        }

                        if (!isRunning)
                        {
                            //Check if it has errored
                            zWaveMethodResponse = ZWaveService.ZWaveDataResetMethodAsync("GetResetResult", SelectedInterface.Unique).Result;

                            // Once the reset is no longer running, a non-empty result is error
                            // text. The stepper still advances, but the summary reports the error.
                            if (!string.IsNullOrWhiteSpace(zWaveMethodResponse.Response))
                            {
                                //Error string not empty - data reset had an error - will still need to advance to next step
                                sb.AppendLine("<tr><td>Data reset ran into an error and may not have finished completely</td></tr>");
                                sb.AppendLine("<tr><td>" + zWaveMethodResponse.Response + "</td></tr>");
                                actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function ERRORED. See log for details."));
                                actions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                                actions.Add(new FeaturePageAction("scroll_bot", "#step3-log-table-body"));
                                // next_step advances from the log step, unlike the start handlers'
                                // error path, which sets step 4 directly.
                                actions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                            }
                            else
                            {
                                // Data reset succeeded - however the plugin will need to restart for it to be completed - wait on that - that's where most errors will happen..
                                sb.AppendLine("<tr><td>Waiting for Z-Wave interface to start</td></tr>");

                                try
                                {
                                    // After a reset with no error, completion is judged only by
                                    // whether the store again has an enabled interface.
                                    var isDone = ZWaveInterfaceDataStore.GetInstance().HasEnabledInterfaces();
                                    if (isDone) 
                                    {
                                        sb.AppendLine("<tr><td>Data reset completed successfully</td></tr>");
                                        actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function SUCCEEDED."));
                                        actions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                                        actions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                                    }
                                    else
                                    {
                                       
                                        // No enabled interface yet, so the log is shown and
                                        // another tagged poll is scheduled.
                                        actions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                                        actions.Add(new FeaturePageAction("scroll_bot", "#step3-log-table-body"));

                                        var statusRequest = new GenericJsonData();
                                        statusRequest.Put("request", GetFuncStatusKey);
                                        statusRequest.Put("calling-func", "data-reset");

                                        actions.Add(new CallbackPageAction(new JsonRequest(statusRequest).ToJson(), 2000));
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // An error from the store check is logged and shown in the
                                    // table, and polling continues rather than ending the step.
                                    Logging.Log(ex);
                                    sb.AppendLine("<tr><td>The Z-Wave plugin is encountering some problems while restarting</td></tr>");
                                    sb.AppendLine("<tr><td>" + ex.Message + "</td></tr>");
                                    sb.AppendLine("<tr><td>Please continue to wait</td></tr>");

                                    actions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                                    actions.Add(new FeaturePageAction("scroll_bot", "#step3-log-table-body"));

                                    var statusRequest = new GenericJsonData();
                                    statusRequest.Put("request", GetFuncStatusKey);
                                    statusRequest.Put("calling-func", "data-reset");

                                    actions.Add(new CallbackPageAction(new JsonRequest(statusRequest).ToJson(), 2000));
                                }
                            }
                        }
                        else
                        {
                            // The reset is still running, or its status could not be read, so the
                            // log is shown and the tagged poll repeats.
                            actions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                            actions.Add(new FeaturePageAction("scroll_bot", "#step3-log-table-body"));

                            var statusRequest = new GenericJsonData();
                            statusRequest.Put("request", GetFuncStatusKey);
                            statusRequest.Put("calling-func", "data-reset");
                            actions.Add(new CallbackPageAction(new JsonRequest(statusRequest).ToJson(), 2000));
                        }
                    }
                }
                else
                {
                    // In this branch a non-boolean answer is not caught locally. It reaches the
                    // outer catch, which rethrows, so this call schedules no further poll.
                    isRunning = Convert.ToBoolean(ZWaveService.ZWaveProcessIsRunningAsync().Result.Response);

                    //Get log data..
                    zWaveMethodResponse = ZWaveService.GetZWaveStatusAsync().Result;

                    // Blank status text leaves the table as it is. Otherwise the whole status text
                    // is turned into rows.
                    if (!string.IsNullOrWhiteSpace(zWaveMethodResponse.Response))
                    {
                        //format string as list items - write it to the format page..

                        sb = new System.Text.StringBuilder();

                        // Splits only on "\r\n". Example: "Step A\r\nStep B" gives two rows, while
                        // a lone "\n" stays inside one row.
                        var lines = zWaveMethodResponse.Response.Split(new[] { "\r\n" }, StringSplitOptions.None);

                        foreach (var line in lines)
                        {
                            sb.AppendLine("<tr><td>" + line+"</td></tr>");
                        }

                        actions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                        actions.Add(new FeaturePageAction("scroll_bot", "#step3-log-table-body"));
                    }

                    // When the process has stopped, its result decides the summary. Only text that
                    // parses as true counts as success.
                    if (!isRunning)
                    {
                        var success = false;
                        var result = "";

                        try
                        {
                            result = ZWaveService.GetZWaveProcessResultAsync(SelectedInterface.Unique).Result.Response;
                            success = Convert.ToBoolean(result);
                        }
                        catch (Exception ex)
                        {
                            // A result that is not a boolean, or a failed call, counts as a
                            // failure, and the raw result text goes into the summary.
                            Logging.Log(ex, "Trying to determine boolean result from "+result);
                            success = false;
                        }

                        //All Done - advance to next step
                        if (!success)
                        {
                            actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function FAILED for an unknown reason. Please try again. Message - " + result));
                        }
                        else
                        {
                            actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", "Controller Function SUCCEEDED."));
                        }
                        // The stepper advances whether the result was success or failure.
                        actions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                    }
                    else
                    {
                        // Still running, so another untagged poll is scheduled with the same
                        // delay.
                        var statusRequest = new JsonRequest { Request = GetFuncStatusKey };
                        actions.Add(new CallbackPageAction(statusRequest.ToJson(), 2000));
                    }
                }
                response.PageActions = actions;
                return response;
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// Asks the service to abort the running process. The returned task is not awaited, so "ok"
        /// means only that the request was issued, and the status polling shows the outcome.
        /// </summary>
        private JsonResponse Abort(JsonRequest request)
        {
            try
            {
                ZWaveService.ZWaveAbortProcessAsync();
                return new JsonResponse(request, "ok");
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
        }

    }
}
