// Replacement for the Google.Apis.SmartDeviceManagement.v1 client library (not served here): the
// Smart Device Management service, its enterprises' devices and structures, and the requests part
// 004 sends, built on the served Google.Apis client classes, which make the REST calls.
using System.Collections.Generic;
using Google.Apis.Discovery;
using Google.Apis.Requests;
using Google.Apis.Services;
using Google.Apis.SmartDeviceManagement.v1.Data;
using Google.Apis.Util;

namespace Google.Apis.SmartDeviceManagement.v1
{
    /// <summary>The Smart Device Management API, v1.</summary>
    public class SmartDeviceManagementService : BaseClientService
    {
        public SmartDeviceManagementService(Initializer initializer) : base(initializer)
        {
            Enterprises = new EnterprisesResource(this);
        }

        public override IList<string> Features => new string[0];

        public override string Name => "smartdevicemanagement";

        /// <summary>The initializer's BaseUri when it has one, else Google's endpoint.</summary>
        public override string BaseUri => BaseUriOverride ?? "https://smartdevicemanagement.googleapis.com/";

        public override string BasePath => "";

        public class Scope
        {
            /// <summary>See and control the devices the user shared.</summary>
            public const string SdmService = "https://www.googleapis.com/auth/sdm.service";
        }

        public virtual EnterprisesResource Enterprises { get; }
    }

    /// <summary>A call on one resource of the API (a parent or a device name); the response is read as TResponse.</summary>
    public class SmartDeviceManagementRequest<TResponse> : ClientServiceRequest<TResponse>
    {
        private readonly string _methodName;
        private readonly string _httpMethod;
        private readonly string _restPath;
        private readonly object _body;

        public SmartDeviceManagementRequest(IClientService service, string methodName, string httpMethod, string restPath, string resource, object body = null) : base(service)
        {
            _methodName = methodName;
            _httpMethod = httpMethod;
            _restPath = restPath;
            _body = body;
            Resource = resource;
            InitParameters();
        }

        /// <summary>The resource name, put into the path as it is (slashes included).</summary>
        [RequestParameter("resource", RequestParameterType.Path)]
        public virtual string Resource { get; private set; }

        public override string MethodName => _methodName;

        public override string HttpMethod => _httpMethod;

        public override string RestPath => _restPath;

        protected override object GetBody() => _body;

        protected override void InitParameters()
        {
            base.InitParameters();
            RequestParameters.Add("resource", new Parameter { Name = "resource", IsRequired = true, ParameterType = "path" });
        }
    }

    public class EnterprisesResource
    {
        public EnterprisesResource(IClientService service)
        {
            Devices = new DevicesResource(service);
            Structures = new StructuresResource(service);
        }

        public virtual DevicesResource Devices { get; }

        public virtual StructuresResource Structures { get; }

        /// <summary>A resource of the API, whose requests go through the service.</summary>
        public abstract class ServiceResource
        {
            protected readonly IClientService _service;

            protected ServiceResource(IClientService service)
            {
                _service = service;
            }
        }

        public class DevicesResource : ServiceResource
        {
            public DevicesResource(IClientService service) : base(service)
            {
            }

            /// <summary>The devices of an enterprise ("enterprises/PROJECT").</summary>
            public virtual SmartDeviceManagementRequest<GoogleHomeEnterpriseSdmV1ListDevicesResponse> List(string parent) =>
                new SmartDeviceManagementRequest<GoogleHomeEnterpriseSdmV1ListDevicesResponse>(_service, "list", "GET", "v1/{+resource}/devices", parent);

            /// <summary>Runs a command on the device of that name.</summary>
            public virtual SmartDeviceManagementRequest<GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandResponse> ExecuteCommand(GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandRequest body, string name) =>
                new SmartDeviceManagementRequest<GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandResponse>(_service, "executeCommand", "POST", "v1/{+resource}:executeCommand", name, body);
        }

        public class StructuresResource : ServiceResource
        {
            public StructuresResource(IClientService service) : base(service)
            {
            }

            /// <summary>The structures (homes) of an enterprise.</summary>
            public virtual SmartDeviceManagementRequest<GoogleHomeEnterpriseSdmV1ListStructuresResponse> List(string parent) =>
                new SmartDeviceManagementRequest<GoogleHomeEnterpriseSdmV1ListStructuresResponse>(_service, "list", "GET", "v1/{+resource}/structures", parent);
        }
    }
}

namespace Google.Apis.SmartDeviceManagement.v1.Data
{
    using Newtonsoft.Json;

    public class GoogleHomeEnterpriseSdmV1Device
    {
        /// <summary>"enterprises/PROJECT/devices/ID".</summary>
        [JsonProperty("name")]
        public virtual string Name { get; set; }

        /// <summary>For example "sdm.devices.types.THERMOSTAT".</summary>
        [JsonProperty("type")]
        public virtual string Type { get; set; }

        /// <summary>Each trait's fields, read as JSON objects.</summary>
        [JsonProperty("traits")]
        public virtual IDictionary<string, object> Traits { get; set; }

        [JsonProperty("parentRelations")]
        public virtual IList<GoogleHomeEnterpriseSdmV1ParentRelation> ParentRelations { get; set; }
    }

    /// <summary>The room (or structure) a device is in.</summary>
    public class GoogleHomeEnterpriseSdmV1ParentRelation
    {
        [JsonProperty("displayName")]
        public virtual string DisplayName { get; set; }

        /// <summary>"enterprises/PROJECT/structures/S/rooms/R".</summary>
        [JsonProperty("parent")]
        public virtual string Parent { get; set; }
    }

    public class GoogleHomeEnterpriseSdmV1Structure
    {
        [JsonProperty("name")]
        public virtual string Name { get; set; }

        [JsonProperty("traits")]
        public virtual IDictionary<string, object> Traits { get; set; }
    }

    public class GoogleHomeEnterpriseSdmV1ListDevicesResponse
    {
        [JsonProperty("devices")]
        public virtual IList<GoogleHomeEnterpriseSdmV1Device> Devices { get; set; }
    }

    public class GoogleHomeEnterpriseSdmV1ListStructuresResponse
    {
        [JsonProperty("structures")]
        public virtual IList<GoogleHomeEnterpriseSdmV1Structure> Structures { get; set; }
    }

    public class GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandRequest
    {
        /// <summary>For example "sdm.devices.commands.ThermostatMode.SetMode".</summary>
        [JsonProperty("command")]
        public virtual string Command { get; set; }

        [JsonProperty("params")]
        public virtual IDictionary<string, object> Params__ { get; set; }
    }

    public class GoogleHomeEnterpriseSdmV1ExecuteDeviceCommandResponse
    {
        [JsonProperty("results")]
        public virtual IDictionary<string, object> Results { get; set; }
    }
}
