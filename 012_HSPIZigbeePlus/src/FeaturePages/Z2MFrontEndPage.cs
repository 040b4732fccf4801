/*
 * Builds the URL of the Zigbee2MQTT web front end and sends it as the source of the page's iframe,
 * in answer to the single load-page request.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;

namespace HSPI_ZigbeePlus.FeaturePages
{
    internal class Z2MFrontEndPage : AbstractFeaturePage
    {
        private Controller _controller = Controller.GetInstance();

        private const string LoadPageKey = "load-page";

        public override string FileName { get; set; } = "z2m-frontend.html";
        public override string Title { get; set; } = "Zigbee2MQTT Front-End";

        public Z2MFrontEndPage()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
        }
        
        private JsonResponse LoadPage(JsonRequest request)
        {
            var pageActionsResponse = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var loadFrontendRequest = new LoadFrontendJsonRequest(request);

                // initial values are on the requesting host
                var port = 8080;
                var hostname = loadFrontendRequest.Hostname;

                // if the bridge config has been discovered, use its frontend port
                if (_controller?.Zigbee2MqttClient?.BridgeInfo?.Config?.Frontend != null
                    && _controller.Zigbee2MqttClient.BridgeInfo.Config.Frontend.Port > 0)
                {
                    port = _controller.Zigbee2MqttClient.BridgeInfo.Config.Frontend.Port;
                }

                // if the Zigbee2MQTT is not local, use the external controller hostname
                if (_controller.Zigbee2MqttExternal && !string.IsNullOrEmpty(_controller.Zigbee2MqttIpAddress))
                {
                    hostname = _controller.Zigbee2MqttIpAddress;
                }

                var host = $"http://{hostname}:{port}";
                if (!string.IsNullOrEmpty(_controller.Zigbee2MqttAuthToken))
                {
                    host += $"?token={_controller.Zigbee2MqttAuthToken}";
                }
                pageActions.Add(new FeaturePageAction("set_src_attr", "#z2m-frontend-iframe", host));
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
