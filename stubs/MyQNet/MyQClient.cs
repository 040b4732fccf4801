// Stand-in for the MyQNet library: a client of the MyQ cloud (sign-in, account, devices, door and lamp actions) over HTTP.
// It talks to the address of the MYQ_URL environment variable (default http://127.0.0.1:8090/), never to the real cloud.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MyQNet
{
    public class DeviceState
    {
        /// <summary>open, closed, opening, closing or stopped.</summary>
        [JsonProperty("door_state")]
        public string DoorState { get; set; }

        /// <summary>on or off.</summary>
        [JsonProperty("lamp_state")]
        public string LampState { get; set; }
    }

    public class Device
    {
        [JsonProperty("serial_number")]
        public string SerialNmuber { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>garagedoor, lamp or gateway.</summary>
        [JsonProperty("device_family")]
        public string DeviceFamily { get; set; }

        [JsonProperty("state")]
        public DeviceState State { get; set; } = new DeviceState();

        public bool IsLamp() => DeviceFamily == "lamp";

        public bool IsGateway() => DeviceFamily == "gateway";
    }

    public class DevicesResponse
    {
        public List<Device> devices { get; set; }
    }

    /// <summary>
    /// Signs in with user name and password for a bearer token, then reads the account and works on
    /// its devices. A refused request throws HttpRequestException with the service's answer.
    /// </summary>
    public class MyQClient
    {
        private readonly HttpClient _http = new HttpClient();
        private readonly Action<string, object[]> _log;
        private readonly Func<bool> _enableTrace;
        private string _accountId;

        public MyQClient(Action<string, object[]> log, Func<bool> enableTrace)
        {
            _log = log;
            _enableTrace = enableTrace;
            _http.BaseAddress = new Uri(Environment.GetEnvironmentVariable("MYQ_URL") ?? "http://127.0.0.1:8090/");
        }

        public async Task AuthenticateAsync(string username, string password)
        {
            var form = new FormUrlEncodedContent(new Dictionary<string, string> { ["grant_type"] = "password", ["username"] = username, ["password"] = password });
            JObject token = await SendAsync(new HttpRequestMessage(HttpMethod.Post, "oauth/token") { Content = form });
            _http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", (string)token["access_token"]);
        }

        public async Task GetAccountInfoAsync()
        {
            _accountId = (string)(await SendAsync(new HttpRequestMessage(HttpMethod.Get, "api/v5/My")))["Account"]["Id"];
        }

        public DevicesResponse GetDevices() =>
            SendAsync(new HttpRequestMessage(HttpMethod.Get, $"api/v5.1/Accounts/{_accountId}/Devices")).GetAwaiter().GetResult().ToObject<DevicesResponse>();

        public Task SetDoorStateAsync(string serialNumber, bool open) => ActAsync(serialNumber, open ? "open" : "close");

        public Task SetLampStateAsync(string serialNumber, bool on) => ActAsync(serialNumber, on ? "on" : "off");

        private Task ActAsync(string serialNumber, string action) =>
            SendAsync(new HttpRequestMessage(HttpMethod.Put, $"api/v5.1/Accounts/{_accountId}/Devices/{serialNumber}/actions")
            {
                Content = new StringContent(JsonConvert.SerializeObject(new { action_type = action }), Encoding.UTF8, "application/json")
            });

        private async Task<JObject> SendAsync(HttpRequestMessage request)
        {
            if (_enableTrace()) _log("MyQ request {0} {1}", new object[] { request.Method, request.RequestUri });
            using (HttpResponseMessage response = await _http.SendAsync(request))
            {
                string body = await response.Content.ReadAsStringAsync();
                if (_enableTrace()) _log("MyQ response {0} {1}", new object[] { (int)response.StatusCode, body });
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException($"MyQ refused {request.Method} {request.RequestUri}: {(int)response.StatusCode} {body}");
                return body.Length == 0 ? new JObject() : JObject.Parse(body);
            }
        }
    }
}
