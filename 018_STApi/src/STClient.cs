using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace STApi
{
    /// <summary>
    /// Client of the SmartThings REST API. Every request carries the personal access token as a
    /// bearer token and goes through LoggingHandler; replies other than 2xx throw STException.
    /// </summary>
    public class STClient
    {
        /// <summary>
        /// The API root; the plug-in points it elsewhere from its settings.
        /// </summary>
        public string BaseUrl { get; set; } = "https://api.smartthings.com/v1";

        private static readonly JsonSerializerSettings JsonSettings = new JsonSerializerSettings
        {
            ContractResolver = new CamelCasePropertyNamesContractResolver(),
            NullValueHandling = NullValueHandling.Ignore
        };

        /// <summary>
        /// Set by GetNextPage for the one list call it replays on this thread.
        /// </summary>
        [ThreadStatic]
        private static string _pageUrl;

        private readonly HttpClient _http;
        private string _accessToken;

        /// <summary>
        /// log takes a format and its arguments, as the plug-ins' Logger.LogDebug does; the
        /// request and response dumps are passed with none.
        /// </summary>
        public STClient(Action<string, object[]> log, Func<bool> needLog)
        {
            _http = new HttpClient(new LoggingHandler(new HttpClientHandler(), text => log(text, new object[0]), needLog));
        }

        public void SetAccessToken(string accessToken)
        {
            _accessToken = accessToken;
        }

        public PagedLocations ListLocations()
        {
            return Send<PagedLocations>(HttpMethod.Get, "/locations");
        }

        public PagedRooms ListRooms(string locationId)
        {
            return Send<PagedRooms>(HttpMethod.Get, "/locations/" + Uri.EscapeDataString(locationId) + "/rooms");
        }

        public PagedScenes ListScenes(string locationId)
        {
            return Send<PagedScenes>(HttpMethod.Get, "/scenes" + Query(Param("locationId", new[] { locationId })));
        }

        public void ExecuteScene(string sceneId, string locationId)
        {
            Send<object>(HttpMethod.Post, "/scenes/" + Uri.EscapeDataString(sceneId) + "/execute" + Query(Param("locationId", new[] { locationId })));
        }

        public PagedDevices GetDevices(IEnumerable<string> capability, IEnumerable<string> locationId, IEnumerable<string> deviceId, string capabilitiesMode)
        {
            return Send<PagedDevices>(HttpMethod.Get, "/devices" + Query(Param("capability", capability), Param("locationId", locationId),
                Param("deviceId", deviceId), Param("capabilitiesMode", new[] { capabilitiesMode })));
        }

        public DeviceStatus GetDeviceStatus(string deviceId)
        {
            return Send<DeviceStatus>(HttpMethod.Get, "/devices/" + Uri.EscapeDataString(deviceId) + "/status");
        }

        public void ExecuteDeviceCommands(DeviceCommandsRequest request, string deviceId)
        {
            Send<object>(HttpMethod.Post, "/devices/" + Uri.EscapeDataString(deviceId) + "/commands", request);
        }

        /// <summary>
        /// Reads the page that a list's _links.next points to, through the list call that produced
        /// it, so the page comes back as the same type.
        /// </summary>
        public T GetNextPage<T>(Link next, Func<T> listCall)
        {
            _pageUrl = next.Href;
            try
            {
                return listCall();
            }
            finally
            {
                _pageUrl = null;
            }
        }

        private static IEnumerable<string> Param(string name, IEnumerable<string> values)
        {
            return (values ?? new string[0]).Where(v => v != null).Select(v => name + "=" + Uri.EscapeDataString(v));
        }

        private static string Query(params IEnumerable<string>[] parameters)
        {
            var query = string.Join("&", parameters.SelectMany(p => p));
            return query.Length == 0 ? "" : "?" + query;
        }

        private T Send<T>(HttpMethod method, string path, object body = null)
        {
            var request = new HttpRequestMessage(method, _pageUrl ?? BaseUrl.TrimEnd('/') + path);
            _pageUrl = null;
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _accessToken);
            if (body != null)
            {
                request.Content = new StringContent(JsonConvert.SerializeObject(body, JsonSettings), Encoding.UTF8, "application/json");
            }
            using (var response = _http.SendAsync(request).GetAwaiter().GetResult())
            {
                var text = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
                if (!response.IsSuccessStatusCode)
                {
                    throw new STException(string.Format("SmartThings replied {0} {1}: {2}", (int)response.StatusCode, response.ReasonPhrase, text), (int)response.StatusCode, text);
                }
                return JsonConvert.DeserializeObject<T>(text, JsonSettings);
            }
        }
    }

    public class STException : Exception
    {
        public int StatusCode { get; private set; }

        public string Response { get; private set; }

        public STException(string message, int statusCode, string response) : base(message)
        {
            StatusCode = statusCode;
            Response = response;
        }
    }

    public class Link
    {
        public string Href { get; set; }
    }

    public class Links
    {
        public Link Next { get; set; }
    }

    public class PagedLocation
    {
        public Guid? LocationId { get; set; }
        public string Name { get; set; }
    }

    /// <summary>
    /// One page of a list; _links.next points to the next page.
    /// </summary>
    public class Paged<T>
    {
        public List<T> Items { get; set; }
        public Links _links { get; set; }
    }

    public class PagedLocations : Paged<PagedLocation>
    {
    }

    public class Room
    {
        public Guid? LocationId { get; set; }
        public Guid? RoomId { get; set; }
        public string Name { get; set; }
    }

    public class PagedRooms : Paged<Room>
    {
    }

    public class SceneSummary
    {
        public string SceneId { get; set; }
        public string SceneName { get; set; }
        public string LocationId { get; set; }
    }

    public class PagedScenes : Paged<SceneSummary>
    {
    }

    public enum DeviceIntegrationType
    {
        [System.Runtime.Serialization.EnumMember(Value = @"DTH")]
        Dth = 0,

        [System.Runtime.Serialization.EnumMember(Value = @"ENDPOINT_APP")]
        Endpoint_app = 1,

        [System.Runtime.Serialization.EnumMember(Value = @"HUB")]
        Hub = 2,

        [System.Runtime.Serialization.EnumMember(Value = @"VIPER")]
        Viper = 3,

        [System.Runtime.Serialization.EnumMember(Value = @"VIRTUAL")]
        Virtual = 4,
    }

    public class CapabilityReference
    {
        public string Id { get; set; }
    }

    public class Component
    {
        public string Id { get; set; }
        public List<CapabilityReference> Capabilities { get; set; }
    }

    public class Device
    {
        public string DeviceId { get; set; }
        public string Name { get; set; }
        public string Label { get; set; }
        public string LocationId { get; set; }
        public string RoomId { get; set; }
        [JsonConverter(typeof(StringEnumConverter))]
        public DeviceIntegrationType Type { get; set; }
        public List<Component> Components { get; set; }
    }

    public class PagedDevices : Paged<Device>
    {
    }

    public class AttributeState
    {
        public object Value { get; set; }
        public string Unit { get; set; }
    }

    /// <summary>
    /// Attribute name to its state.
    /// </summary>
    public class CapabilityStatus : Dictionary<string, AttributeState>
    {
    }

    /// <summary>
    /// Capability id to its status.
    /// </summary>
    public class ComponentStatus : Dictionary<string, CapabilityStatus>
    {
    }

    public class DeviceStatus
    {
        public Dictionary<string, ComponentStatus> Components { get; set; }
    }

    public class DeviceCommand
    {
        public string Component { get; set; }
        public string Capability { get; set; }
        public string Command { get; set; }
        public List<object> Arguments { get; set; }
    }

    public class DeviceCommandsRequest
    {
        public List<DeviceCommand> Commands { get; set; }
    }
}
