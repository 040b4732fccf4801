namespace HSPI_ZWaveGui.Features
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

    using global::HomeSeer.PluginSdk.Features;
    using global::HomeSeer.PluginSdk.Features.Responses;
    using global::HomeSeer.PluginSdk.Features.Responses.PageActions;

    using global::HSPI_ZWaveGui.Model.Data;
    using global::HSPI_ZWaveGui.Model.Data.Api;
    using global::HSPI_ZWaveGui.Model.ZWave;

    using global::QuareVio;

    using Newtonsoft.Json;

    using JsonResponse = global::HomeSeer.PluginSdk.Features.Responses.JsonResponse;

    /// <summary>
    /// Page for listing serial ports and ZNet systems, and for editing, deleting, enabling and
    /// disabling interfaces, which are identified by their unique id.
    /// </summary>
    public class ManageInterfacesFeature : AbstractFeaturePage
    {
        /// <summary> Backing field for the file name of this page. </summary>
        public override string FileName { get; set; } = "manage-interfaces.html";

        /// <summary> Backing field for the title of this page. Displayed at the top of the page and used for navigation. </summary>
        public override string Title { get; set; } = "Manage Interfaces";

        IZWaveDataApi ZWaveService => ZWaveDataService.GetInstance().ZWaveService;

        private const string InterfaceSerialPortSelectId = "interface-com";

        private const string InterfaceZNetSelectId = "interface-znet";

        private const string LoadPageKey = "load-page";

        private const string EditInterfaceKey = "edit-interface";

        private const string DeleteInterfaceKey = "delete-interface";

        private const string EnableInterfaceKey = "enable-interface";

        private const string DisableInterfaceKey = "disable-interface";

        public ManageInterfacesFeature()
        {
            this.RegisterRequestCallback(LoadPageKey, this.LoadPage);
            this.RegisterRequestCallback(EditInterfaceKey, this.EditInterface);
            this.RegisterRequestCallback(DeleteInterfaceKey, this.DeleteInterface);
            this.RegisterRequestCallback(EnableInterfaceKey, this.EnableInterface);
            this.RegisterRequestCallback(DisableInterfaceKey, this.DisableInterface);
        }

        private JsonResponse LoadPage(JsonRequest request)
        {
            try
            {
                // get the data
                var pageActions = new List<FeaturePageAction>();

                // Each select is first replaced as HTML and then initialised; in the reverse order
                // the init would run on the old element.
                pageActions.Add(new FeaturePageAction("set_html", $"#{InterfaceSerialPortSelectId}-row", this.GetSerialPortConfigHtml()));
                pageActions.Add(new FeaturePageAction("init_select", $"#{InterfaceSerialPortSelectId}"));

                pageActions.Add(new FeaturePageAction("set_html", $"#{InterfaceZNetSelectId}-row", this.GetZnetConfigHtml()));
                pageActions.Add(new FeaturePageAction("init_select", $"#{InterfaceZNetSelectId}"));

                return new PageActionResponse(request) { PageActions = pageActions };
            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        private JsonResponse EditInterface(JsonRequest request)
        {
            try
            {
                // grab the data
                var mgmInterfacesRequest = new ManageInterfacesJsonRequest(request);

                // Fields that are absent arrive as empty strings rather than null, so the service
                // receives an empty value for whichever connection type is not used.
                var apiResponse = this.ZWaveService.UpdateInterfaceAsync(
                    mgmInterfacesRequest.Unique,
                    mgmInterfacesRequest.Name,
                    mgmInterfacesRequest.ZNet,
                    mgmInterfacesRequest.IpAddress,
                    mgmInterfacesRequest.Port,
                    mgmInterfacesRequest.SerialPort).Result;

                // The service message is always returned as the body. The error flag is added only
                // on failure, so the page must check for that flag rather than rely on the text.
                var response = new JsonResponse(request, apiResponse.Response);

                if (!apiResponse.Result)
                {
                    // The value has a leading space, " true", so the page must test whether the
                    // flag is present and not compare it to exactly "true".
                    response.Put("error", " true");
                }

                return response;

            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        private JsonResponse DeleteInterface(JsonRequest request)
        {
            try
            {
                // grab the data
                var mgmInterfacesRequest = new ManageInterfacesJsonRequest(request);

                var apiResponse = this.ZWaveService.DeleteInterfaceAsync(mgmInterfacesRequest.Unique).Result;

                var response = new JsonResponse(request, apiResponse.Response);

                if (!apiResponse.Result)
                {
                    response.Put("error", " true");
                }

                return response;

            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        private JsonResponse EnableInterface(JsonRequest request)
        {
            try
            {
                // grab the data
                var mgmInterfacesRequest = new ManageInterfacesJsonRequest(request);

                var apiResponse = this.ZWaveService.StartInterfaceAsync(mgmInterfacesRequest.Unique).Result;

                var response = new JsonResponse(request, apiResponse.Response);

                if (!apiResponse.Result)
                {
                    response.Put("error", " true");
                }

                return response;

            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        private JsonResponse DisableInterface(JsonRequest request)
        {
            try
            {
                // grab the data
                var mgmInterfacesRequest = new ManageInterfacesJsonRequest(request);

                var apiResponse = this.ZWaveService.StopInterfaceAsync(mgmInterfacesRequest.Unique).Result;

                var response = new JsonResponse(request, apiResponse.Response);

                if (!apiResponse.Result)
                {
                    response.Put("error", " true");
                }

                return response;

            }
            catch (Exception e)
            {
                Logging.Log(e);
                throw;
            }
        }

        /// <summary>
        /// If the address list is null or empty, a message is shown in place of the select, so
        /// init_select then finds no element with that id.
        /// </summary>
        private string GetZnetConfigHtml()
        {
            var znetAddresses = this.ZWaveService.GetZNetIPAddressesAsync().Result;

            var txt = new StringBuilder();

            if (znetAddresses != null && znetAddresses.Count > 0)
            {
                txt.AppendLine($"<select class='mdb-select md-form' id='{InterfaceZNetSelectId}' name='{InterfaceZNetSelectId}'>");
                // The disabled, pre-selected first option makes the select show a prompt until the
                // user chooses a real entry.
                txt.AppendLine($"<option value='' disabled selected>ZNet Interface</option>");

                foreach (var ip in znetAddresses)
                {
                    txt.AppendLine($"<option value='{ip}'>{ip}</option>");
                }

                txt.AppendLine("</select>");
            }
            else
            {
                txt.AppendLine("<div>Unable to access find.homeseer.com to get system list</div>");
            }

            return txt.ToString();
        }

        private string GetSerialPortConfigHtml()
        {
            var txt = new StringBuilder();
            txt.AppendLine($"<select class='mdb-select md-form' id='{InterfaceSerialPortSelectId}' name='{InterfaceSerialPortSelectId}'>");
            txt.AppendLine($"<option value='' disabled selected>Serial Port</option>");
            foreach (string s in this.ZWaveService.GetSerialPortsAsync().Result)
            {
                // Blank port names are skipped so that no empty selectable option appears beside
                // the disabled prompt.
                if (!string.IsNullOrWhiteSpace(s))
                {
                    txt.AppendLine($"<option value='{s}'>{s}</option>");
                }
            }

            txt.AppendLine($"</select>");
            return txt.ToString();
        }
    }

    /// <summary>
    /// Only "unique" is required. All other fields are optional and read as an empty string when
    /// absent; Name has no such fallback.
    /// </summary>
    public class ManageInterfacesJsonRequest : JsonRequest
    {
        /// <summary> The interface unique id key </summary>
        protected const string UniqueKey = "unique";

        /// <summary> The interface name key </summary>
        protected const string NameKey = "name";

        /// <summary> The IP address key </summary>
        protected const string IpAddressKey = "ipaddress";

        /// <summary> The port key </summary>
        protected const string PortKey = "port";

        /// <summary> The ZNet key </summary>
        protected const string ZNetKey = "znet";

        /// <summary> The serial port key </summary>
        protected const string SerialPortKey = "comport";

        /// <summary> Gets the interface unique id. </summary>
        /// <value> Gets the interface unique id. </value>
        public string Unique
        {
            get => this.Get(UniqueKey);

            private set => this.Put(UniqueKey, value);
        }

        /// <summary> Gets the interface name. </summary>
        /// <value> Gets the interface name. </value>
        public string Name
        {
            get => this.Get(NameKey);

            private set => this.Put(NameKey, value);
        }

        /// <summary> Gets the IP address, or an empty string. </summary>
        /// <value> Gets the IP address, or an empty string. </value>
        public string IpAddress
        {
            // This fallback lets one request type serve edit, delete, enable and disable, even
            // though only edit sends connection details.
            get => this.Contains(IpAddressKey) ? this.Get(IpAddressKey) : "";

            private set => this.Put(IpAddressKey, value);
        }

        /// <summary> Gets the port, or an empty string. </summary>
        /// <value> Gets the port, or an empty string. </value>
        public string Port
        {

            get => this.Contains(PortKey) ? this.Get(PortKey) : "";
            private set => this.Put(PortKey, value);
        }

        /// <summary> Gets the ZNet value, or an empty string. </summary>
        /// <value> Gets the ZNet value, or an empty string. </value>
        public string ZNet
        {
            get => this.Contains(ZNetKey) ? this.Get(ZNetKey) : "";

            private set => this.Put(ZNetKey, value);
        }

        /// <summary> Gets the serial port, or an empty string. </summary>
        /// <value> Gets the serial port, or an empty string. </value>
        public string SerialPort
        {
            get => this.Contains(SerialPortKey) ? this.Get(SerialPortKey) : "";

            private set => this.Put(SerialPortKey, value);
        }

        /// <summary> Initializes a new instance of the ManageInterfacesJsonRequest class. </summary>
        /// <param name="request"> The request. </param>
        public ManageInterfacesJsonRequest(JsonRequest request)
            : base(request)
        {
            if (!request.Contains(UniqueKey))
            {
                throw new KeyNotFoundException("unique key not found in data");
            }
        }
    }
}
