/*
 * Runs a stepped page for adding a Z-Wave interface. load-page fills step 2 with a select of
 * interface models from the service; get-config-options takes the chosen model and returns the
 * matching settings HTML for step 3, whose inputs use the two fixed config option ids. add passes
 * model, name and both settings to the service and, on success, hands the new interface's Unique
 * to the page with goto_start_step; start then starts an interface by the Unique in its request. A
 * failed add or start jumps to step 6 with the service's response appended, while exceptions are
 * logged and rethrown.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using QuareVio;

namespace HSPI_ZWaveGui.Features
{
    public class AddInterfaceFeature : AbstractFeaturePage
    {
        /// <summary>
        /// Element ids shared by the generated HTML and the init_select actions, so both sides
        /// always refer to the same elements.
        /// </summary>
        private const string InterfaceModelSelectListId = "step2-interface-model-sl";
        private const string ConfigOption1Id = "step3-config-option1";
        private const string ConfigOption2Id = "step3-config-option2";

        private const string LoadPageKey = "load-page";
        private const string GetConfigOptionsKey = "get-config-options";
        private const string AddKey = "add";
        private const string StartKey = "start";

        private Model.Data.Api.IZWaveDataApi ZWaveService => Model.Data.ZWaveDataService.GetInstance().ZWaveService;

        public override string Title { get; set; } = "Add Interface";
        public override string FileName { get; set; } = "add-interface.html";

        public AddInterfaceFeature()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(GetConfigOptionsKey, GetConfigOptions);
            RegisterRequestCallback(AddKey, AddInterface);
            RegisterRequestCallback(StartKey, StartInterface);
        }

        private JsonResponse LoadPage(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();

                pageActions.Add(new FeaturePageAction("set_html", "#step2-interface-model-content", GetInterfaceModelListHtml()));
                // The select is inserted before it is initialised, because init_select targets the
                // element by the id the inserted HTML has just created.
                pageActions.Add(new FeaturePageAction("init_select", $"#{InterfaceModelSelectListId}"));

                pageActions.Add(new FeaturePageAction("show", "#stepper-content"));

                return new PageActionResponse(request) { PageActions = pageActions };
            }
            catch (Exception ex)
            {
                Logging.Log(ex);
                throw;
            }
        }

        private JsonResponse GetConfigOptions(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var req = new AddInterfaceJsonRequest(request);
                // ModelType is the numeric option value picked from the model list;
                // selectInConfig1 tells whether the branch chosen is one that builds a config
                // option 1 select needing init_select.
                pageActions.Add(new FeaturePageAction("set_html", "#step3-config-content",
                    GetInterfaceConfigHtml(req.ModelType, out var selectInConfig1)));

                if (selectInConfig1)
                {
                    pageActions.Add(new FeaturePageAction("init_select", $"#{ConfigOption1Id}"));
                }

                // Move to next step
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));

                response.PageActions = pageActions;
                return response;
            }
            catch (Exception ex)
            {
                Logging.Log(ex);
                throw;
            }
        }

        private JsonResponse AddInterface(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var req = new AddInterfaceJsonRequest(request);
                // Blocks on the task; Result tells whether the add worked, Unique names the new
                // interface and Response carries the failure text.
                var addResult = ZWaveService.AddInterfaceAsync(req.ModelType, req.Name, req.Config1, req.Config2).Result;

                // On success the new Unique goes to the page through goto_start_step, with an
                // empty target; StartInterface later reads a Unique from its own request.
                if (addResult.Result)
                {
                    // Start interface
                    pageActions.Add(new FeaturePageAction("goto_start_step", "", addResult.Unique));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step6-summary-txt",
                        "Fail to add the Z-Wave interface. Please try again. - " + addResult.Response));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "6"));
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

        private JsonResponse StartInterface(JsonRequest request)
        {
            try
            {
                var pageActions = new List<FeaturePageAction>();
                var response = new PageActionResponse(request);

                var req = new AddInterfaceJsonRequest(request);
                // The Unique comes from the request, as nothing about the added interface is kept
                // in this class between requests.
                var startResult = ZWaveService.StartInterfaceAsync(req.Unique).Result;

                if (startResult.Result)
                {
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step6-summary-txt",
                        "Fail to start the Z-Wave interface. Please try again. - " + startResult.Response));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "6"));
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

        private string GetInterfaceModelListHtml()
        {
            // The required attribute plus the empty, disabled, preselected first option make the
            // browser reject the form until a real model is chosen.
            var sb = new StringBuilder($"<select class='mdb-select md-form' id='{InterfaceModelSelectListId}' required>");

            sb.AppendLine("<option value='' disabled selected>Select an interface model</option>");

            try
            {
                var interfaceModels = ZWaveService.GetZWaveInterfaceModelsAsync().Result;

                foreach (var model in interfaceModels)
                {
                    // NONE is skipped so it never appears as a choice.
                    if (model.ZModel == Model.ZWave.EInterfaceModel.NONE)
                        continue;

                    // The option value is the enum's integer, e.g. a model numbered 3 gives
                    // value='3'; Enum.Parse in GetInterfaceConfigHtml accepts such numeric
                    // strings.
                    sb.AppendLine($"<option value='{Convert.ToInt32(model.ZModel).ToString()}'>{model.ZModelName}</option>");
                }
            }
            catch (Exception ex)
            {
                // A failure while listing models is logged, and the select is still closed and
                // returned with a disabled option in place of models.
                Logging.Log(ex);
                sb.AppendLine($"<option value='' disabled selected>No models available</option>");
            }


            sb.AppendLine("</select>");
            return sb.ToString();
        }

        internal string GetInterfaceConfigHtml(string modelType, out bool selectInConfig1)
        {
            // Enum.Parse takes a name or number string; null, empty or an unknown name throws,
            // which GetConfigOptions logs and rethrows, while an undefined number still parses.
            var model = (Model.ZWave.EInterfaceModel)Enum.Parse(typeof(Model.ZWave.EInterfaceModel), modelType);
            var type = new Model.ZWave.ZwaveInterfaceModel(model).ZType;

            selectInConfig1 = false;

            // ZNET is matched by model before any type test, so it gets the address list whatever
            // its ZType is.
            if (model == Model.ZWave.EInterfaceModel.ZNET)
            {
                selectInConfig1 = true;
                return GetZnetConfigHtml();
            }
            if (type == Model.ZWave.EInterfaceType.ETHERNET)
            {
                return GetEthernetConfigHtml();
            }
            if (type == Model.ZWave.EInterfaceType.USB_HID ||
                     type == Model.ZWave.EInterfaceType.USB_FTDI_Cooper)
            {
                return GetUsbConfigHtml();
            }
            // INTERNAL is reached only when its type is neither Ethernet nor USB; it shows a fixed
            // port and emits no inputs.
            if (model == Model.ZWave.EInterfaceModel.INTERNAL)
            {
                return "<div>Serial Port: /dev/ttyAMA0</div>";
            }

            // Every other model falls back to a serial port select, the second branch that sets
            // selectInConfig1.
            selectInConfig1 = true;
            return GetComPortConfigHtml();
        }

        private string GetZnetConfigHtml()
        {
            var ipAddresses = ZWaveService.GetZNetIPAddressesAsync().Result;
            var sb = new StringBuilder();
            // A null or empty address list yields a text message instead of a select.
            if (null != ipAddresses && ipAddresses.Count > 0)
            {
                sb.AppendLine($"<select class='mdb-select md-form' id='{ConfigOption1Id}' required>");
                sb.AppendLine("<option value='' disabled selected>Choose interface</option>");
                foreach (var ip in ipAddresses)
                {
                    sb.AppendLine($"<option value='{ip}'>{ip}</option>");
                }

                sb.AppendLine("</select>");
            }
            else
            {
                sb.AppendLine($"<div>Unable to access find.homeseer.com to get system list</div>");
            }

            return sb.ToString();
        }

        private string GetEthernetConfigHtml()
        {
            var sb = new StringBuilder("<div>");

            // Config option 1 takes the IP address as text and option 2 the port as a number; the
            // help text lists known ports per device.
            sb.AppendLine($"<input type='text' id='{ConfigOption1Id}' class='form-control' value='' required>");
            sb.AppendLine($"<label for='{ConfigOption1Id}' id='{ConfigOption1Id}.hint'>IP Address</label>");

            sb.AppendLine("</div>");
            sb.AppendLine("<div>");
            sb.AppendLine($"<input type='number' id='{ConfigOption2Id}' class='form-control' value='' aria-describedby='{ConfigOption2Id}.help' required>");
            sb.AppendLine($"<label for='{ConfigOption2Id}' id='{ConfigOption2Id}.hint'>Port</label>");
            sb.AppendLine($"<small id='{ConfigOption2Id}.help' class='text-muted'>Z-Net=2001, iTach IP2SL=4999, LS100=6001</small>");
            sb.AppendLine("</div>");

            return sb.ToString();
        }

        private string GetUsbConfigHtml()
        {
            var sb = new StringBuilder();

            // USB models need no settings, so no config option inputs are emitted.
            sb.AppendLine($"<div>There are no settings for this as it is a USB device.</div>");

            return sb.ToString();
        }

        private string GetComPortConfigHtml()
        {
            var ports = ZWaveService.GetSerialPortsAsync().Result;

            var sb = new StringBuilder();
            sb.AppendLine($"<select class='mdb-select md-form' id='{ConfigOption1Id}' required>");

            sb.AppendLine("<option value='' disabled selected>Serial Port</option>");

            // Blank port names are skipped; an empty list leaves only the placeholder option.
            foreach (var item in ports)
            {
                if (string.IsNullOrWhiteSpace(item))
                    continue;
                sb.AppendLine($"<option value='{item}'>{item}</option>");
            }

            sb.AppendLine("</select>");
            return sb.ToString();
        }
    }
}
