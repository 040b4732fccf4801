/*
 * Serves a settings page for a Zigbee2MQTT back end: the constructor maps four request keys to
 * handlers, and each handler answers with a list of page actions for the browser page to apply.
 * Loading the page combines a status block with an adapter-settings block. The status block sets
 * the start, stop and save buttons from the server's installing, starting or running state. The
 * adapter-settings block rebuilds the serial-port and Z-NET dropdowns and picks a connection type
 * from the stored port string. Start and stop return a fresh status block, and saving returns a
 * fresh adapter-settings block. Each handler catches exceptions, logs them and returns a warning
 * popup action instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZigbeePlus.Util;

namespace HSPI_ZigbeePlus.FeaturePages
{
    internal class Z2MBackEndPage : AbstractFeaturePage
    {

        /// <summary>
        /// Shared controller instance; every handler reaches the Zigbee2MQTT server through its
        /// Zigbee2MqttServer property.
        /// </summary>
        private Controller _controller = Controller.GetInstance();

        private const int ZNetZigbeePort = 2003;
        /// <summary>
        /// Request keys that RegisterRequestCallback uses to route incoming JSON requests to the
        /// handlers below.
        /// </summary>
        private const string LoadPageKey = "load-page";
        private const string StartKey = "start";
        private const string StopKey = "stop";
        private const string SaveSettingsKey = "save-settings";

        public override string FileName { get; set; } = "z2m-backend.html";
        public override string Title { get; set; } = "Zigbee2MQTT Back-End";

        public Z2MBackEndPage()
        {
            // Each key maps to one handler; a request carrying another key is not routed to this
            // page's handlers.
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartKey, StartZ2M);
            RegisterRequestCallback(StopKey, StopZ2M);
            RegisterRequestCallback(SaveSettingsKey, SaveSettings);
        }

        /// <summary>
        /// Tests four states in a fixed order: installing, starting, running, else stopped. The
        /// first true test wins, so a server reporting both installing and running shows as
        /// installing. Start and save are enabled only in the stopped state, and stop only while
        /// running.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForStatusUpdate()
        {
            var pageActions = new List<FeaturePageAction>();
                    
            string status;

            if (_controller.Zigbee2MqttServer.IsInstalling)
            {
                status = "Zigbee2MQTT is being installed, this can take a while, please wait and refresh the page in a few minutes.";
                pageActions.Add(new FeaturePageAction("add_prop", "#start-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("add_prop", "#stop-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("add_prop", "#save-settings-btn", "disabled"));
            }
            else if (_controller.Zigbee2MqttServer.IsStarting)
            {
                status = "Zigbee2MQTT is starting, please refresh the page in a few seconds.";
                pageActions.Add(new FeaturePageAction("add_prop", "#start-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("add_prop", "#stop-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("add_prop", "#save-settings-btn", "disabled"));
            }
            else if (_controller.Zigbee2MqttServer.IsRunning)
            {
                // The Node.js process id is shown only in the running state.
                status = $"Zigbee2MQTT is running (NodeJs PID={_controller.Zigbee2MqttServer.NodePid})";
                pageActions.Add(new FeaturePageAction("add_prop", "#start-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("remove_prop", "#stop-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("add_prop", "#save-settings-btn", "disabled"));
            }
            else
            {
                // This is the fallback branch, so any state not caught above is reported as not
                // running.
                status = $"Zigbee2MQTT is NOT running. Check the Zigbee Adapter settings above and try to start again.";
                pageActions.Add(new FeaturePageAction("remove_prop", "#start-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("add_prop", "#stop-btn", "disabled"));
                pageActions.Add(new FeaturePageAction("remove_prop", "#save-settings-btn", "disabled"));
            }

            // The status text and tooltip setup are added after the button changes, whichever
            // branch ran.
            pageActions.Add(new FeaturePageAction("set_html", "#status-div", status));
            pageActions.Add(new FeaturePageAction("init_tooltips", "", null));

            return pageActions;
        }

        /// <summary>
        /// Rebuilds the adapter form from the server's stored serial port and adapter type. The
        /// connection type is chosen in this order: Z-NET, then network URL, then serial. Z-NET
        /// URLs also contain "://", so the Z-NET test must come first or they would show as a plain
        /// network device.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForAdapterSettingsUpdate()
        {
            var pageActions = new List<FeaturePageAction>();

            // get the existing selected port and options
            string selectedPort = _controller.Zigbee2MqttServer.GetSerialPort();
            // The result may be null; the null-conditional below then leaves zNetSelected false.
            var zNets = FindHsSystems.GetZNetSystems();
            // True only when the stored port exactly equals the URL of a Z-NET found now. A Z-NET
            // URL saved earlier but not found now falls through to the network branch.
            var zNetSelected = zNets?.FirstOrDefault(m => $"tcp://{m.LocalIp}:{ZNetZigbeePort}" == selectedPort) != null;
            
            //  add port select html
            pageActions.Add(new FeaturePageAction("set_html", "#serial-port-div", BuildSerialPortSelect(selectedPort)));
            // init_select follows set_html because set_html replaces the select element with new
            // markup.
            pageActions.Add(new FeaturePageAction("init_select", "#serial-port", null));

            //  add znet select html
            pageActions.Add(new FeaturePageAction("set_html", "#znet-div", BuildZNetSelect(zNets, selectedPort)));
            pageActions.Add(new FeaturePageAction("init_select", "#znet", null));

            //  set adapter-type select
            pageActions.Add(new FeaturePageAction("set_value", "#adapter-type", _controller.Zigbee2MqttServer.GetAdapterType()));
            pageActions.Add(new FeaturePageAction("init_select", "#adapter-type", null));

            // find selected port type
            if (zNetSelected)
            {
                //  set connection-type select to znet and hide the serial port
                pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "znet"));
                pageActions.Add(new FeaturePageAction("init_select", "#connection-type", null));
                // The URL is set read-only here because its value comes from the chosen Z-NET
                // rather than from typing.
                pageActions.Add(new FeaturePageAction("set_value", "#network-url", selectedPort));
                pageActions.Add(new FeaturePageAction("add_prop", "#network-url", "readonly"));
                pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));
                pageActions.Add(new FeaturePageAction("hide", "#serial-port-div", null));
                pageActions.Add(new FeaturePageAction("show", "#network-url-div", null));
                pageActions.Add(new FeaturePageAction("show", "#znet-div", null));
            }

            //  external network device
            else if (selectedPort?.Contains("://") ?? false)
            {
                //  set connection-type select to external device and show the device
                pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "network"));
                pageActions.Add(new FeaturePageAction("init_select", "#connection-type", null));
                pageActions.Add(new FeaturePageAction("set_value", "#network-url", selectedPort));
                // An external network device keeps the URL editable, unlike the Z-NET case.
                pageActions.Add(new FeaturePageAction("remove_prop", "#network-url", "readonly"));
                pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));
                pageActions.Add(new FeaturePageAction("hide", "#serial-port-div", null));
                pageActions.Add(new FeaturePageAction("show", "#network-url-div", null));
                pageActions.Add(new FeaturePageAction("hide", "#znet-div", null));
            }
            // default to serial port
            else
            {
                // set the serial connection type and show the port
                pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "serial"));
                pageActions.Add(new FeaturePageAction("init_select", "#connection-type", null));
                // Serial mode clears the network URL so an old value from another mode does not
                // show.
                pageActions.Add(new FeaturePageAction("set_value", "#network-url", ""));
                pageActions.Add(new FeaturePageAction("show", "#serial-port-div", null));
                pageActions.Add(new FeaturePageAction("hide", "#network-url-div", null));
                pageActions.Add(new FeaturePageAction("hide", "#znet-div", null));
            }

            return pageActions;
        }

        private string BuildSerialPortSelect(string selectedPort)
        {
            var builder = new StringBuilder();
            var ports = Utils.GetSerialPorts();
            builder.AppendLine("<select class='mdb-select md-form' id='serial-port'>");
            builder.AppendLine($"<option value='' disabled {(ports.Contains(selectedPort) ? "" : "selected")}> Select the serial port </option>");
            foreach (var port in ports)
            {
                builder.AppendLine($"<option value ='{port}' {(selectedPort == port ? "selected" : "")}> {port} </option>");
            }
            builder.AppendLine("</select>");
            builder.AppendLine("<label class='active'>Serial Port</label>");
            return builder.ToString();
        }

        /// <summary>
        /// With no Z-NETs found, or a null list, this returns plain text instead of a select
        /// element. Otherwise each option's value is the Z-NET's tcp URL and its label is the
        /// machine name.
        /// </summary>
        private string BuildZNetSelect(List<HsSystem> zNets, string selectedPort)
        {
            var builder = new StringBuilder();
            if (zNets == null || zNets.Count == 0)
            {
                builder.AppendLine("No Z-NET found on your local network.");
            }
            else
            {
                // Repeats the match from GetPageActionsForAdapterSettingsUpdate so the placeholder
                // is unselected only when a listed Z-NET owns the stored port.
                var znetSelected = zNets.FirstOrDefault(m => $"tcp://{m.LocalIp}:{ZNetZigbeePort}" == selectedPort) != null;
                builder.AppendLine("<select class='mdb-select md-form' id='znet'>");
                builder.AppendLine($"<option value='' disabled {(znetSelected ? "" : "selected")}> Select the Z-NET </option>");
                foreach (var zNetItem in zNets)
                {
                    var value = $"tcp://{zNetItem.LocalIp}:{ZNetZigbeePort}";
                    builder.AppendLine($"<option value ='{value}' {(selectedPort == value ? "selected" : "")}> {zNetItem.Machine} </option>");
                }
                builder.AppendLine("</select>");
                builder.AppendLine("<label class='active'>Z-NET</label>");
            }
            return builder.ToString();
        }

        /// <summary>
        /// Status actions are added before adapter actions. If the adapter block throws, the status
        /// actions already added stay in the response, followed by the warning popup.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            var pageActionsResponse = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                pageActions.AddRange(GetPageActionsForStatusUpdate());
                pageActions.AddRange(GetPageActionsForAdapterSettingsUpdate());
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionsResponse.PageActions = pageActions;
            return pageActionsResponse;
        }

        /// <summary>
        /// Start's boolean result chooses a success or a warning popup, and the status block
        /// follows either way. If Start throws, only the warning is returned and the buttons are
        /// left as they were.
        /// </summary>
        private JsonResponse StartZ2M(JsonRequest request)
        {
            var pageActionsResponse = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                if (_controller.Zigbee2MqttServer.Start())
                {
                    pageActions.Add(new FeaturePageAction("popsuccessmessage", "", "Zigbee2MQTT started successfully."));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", "Failed to start Zigbee2MQTT. Check the logs for more information."));
                }
                pageActions.AddRange(GetPageActionsForStatusUpdate());
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionsResponse.PageActions = pageActions;
            return pageActionsResponse;
        }

        /// <summary>
        /// No popup on success; the refreshed status block alone shows the outcome.
        /// </summary>
        private JsonResponse StopZ2M(JsonRequest request)
        {
            var pageActionsResponse = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                _controller.Zigbee2MqttServer.Stop();
                pageActions.AddRange(GetPageActionsForStatusUpdate());
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionsResponse.PageActions = pageActions;
            return pageActionsResponse;
        }

        /// <summary>
        /// An empty field means "leave unchanged", so only non-empty values are written. For
        /// example, SerialPort "" with AdapterType "x" updates only the adapter type. The form is
        /// then re-read from the server, not echoed from the request.
        /// </summary>
        private JsonResponse SaveSettings(JsonRequest request)
        {
            var pageActionsResponse = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveAdapterSettingsJsonRequest(request);
                if (saveSettingsRequest.SerialPort != "")
                {
                    // If this call throws, the adapter type below is not saved and no success
                    // popup is sent.
                    _controller.Zigbee2MqttServer.SetSerialPort(saveSettingsRequest.SerialPort);
                }
                if (saveSettingsRequest.AdapterType != "")
                {
                    _controller.Zigbee2MqttServer.SetAdapterType(saveSettingsRequest.AdapterType);
                }

                // The success popup is sent even when both fields were empty and nothing was
                // written.
                pageActions.Add(new FeaturePageAction("popsuccessmessage", "", "Adapter Settings saved successfully."));
                pageActions.AddRange(GetPageActionsForAdapterSettingsUpdate());
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionsResponse.PageActions = pageActions;
            return pageActionsResponse;
        }
    }
}
