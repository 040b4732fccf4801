// Stand-in for the Tuya cloud OpenAPI on 127.0.0.1 (no real cloud is reached): serves the token
// (grant code and refresh), user devices, specifications and commands endpoints, checks each
// request's signature and access token, and keeps the devices' status in memory.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TuyaCloud
{
    public class TuyaCloudServer : StandIn.HttpStandIn, IDisposable
    {
        readonly string _secret;
        readonly Dictionary<string, long> _accessTokens = new Dictionary<string, long>();
        readonly HashSet<string> _refreshTokens = new HashSet<string>();

        public JArray Devices { get; private set; }
        public string Uid { get; set; } = "standin-user";
        public int ExpireTime { get; set; } = 7200;

        public TuyaCloudServer(int port, string secret, string devicesJson) : base(port)
        {
            _secret = secret;
            Devices = JArray.Parse(devicesJson);
        }

        public void Dispose()
        {
            Stop();
        }

        public JObject FindDevice(string id)
        {
            return Devices.OfType<JObject>().FirstOrDefault(d => (string)d["id"] == id);
        }

        protected override string Answer(HttpListenerRequest request, string body, HttpListenerResponse response)
        {
            JObject reply;
            try
            {
                reply = Answer(request, body);
            }
            catch (Exception ex)
            {
                reply = Fail(500, ex.Message);
            }
            if (reply == null)
            {
                response.StatusCode = 404;
                return null;
            }
            reply["t"] = Now();
            return reply.ToString(Formatting.None);
        }

        JObject Answer(HttpListenerRequest request, string body)
        {
            // Any first path segment is accepted as the version, unlike the Tuya OpenAPI, whose
            // endpoints are served under versioned paths such as v1.0.
            var path = request.Url.AbsolutePath.Trim('/').Split('/');
            bool tokenCall = path.Length >= 2 && path[1] == "token";
            string accessToken = tokenCall ? "" : request.Headers["access_token"] ?? "";
            // The signature here covers only client_id, the access token and t, while the current
            // Tuya OpenAPI signature also covers a nonce and a string built from the method, body
            // hash, headers and URL.
            if (request.Headers["sign"] != Sign(request.Headers["client_id"] + accessToken + request.Headers["t"]))
                return Fail(1004, "sign invalid");

            if (tokenCall)
            {
                if (path.Length == 3)
                {
                    if (!_refreshTokens.Remove(path[2])) return Fail(1012, "token invalid");
                }
                else if (request.QueryString["grant_type"] == "2" && string.IsNullOrEmpty(request.QueryString["code"]))
                {
                    return Fail(1013, "code invalid");
                }
                return Ok(IssueToken());
            }

            if (!_accessTokens.TryGetValue(accessToken, out long expires) || expires <= Now())
                return Fail(1010, "token invalid");

            if (path.Length == 4 && path[1] == "users" && path[3] == "devices")
            {
                if (path[2] != Uid) return Fail(1106, "permission deny");
                var list = new JArray(Devices.Select(d => { var c = (JObject)d.DeepClone(); c.Remove("specifications"); c.Remove("dps"); return c; }));
                return Ok(list);
            }
            var device = path.Length == 4 && path[1] == "devices" ? FindDevice(path[2]) : null;
            if (device == null) return path.Length == 4 && path[1] == "devices" ? Fail(2001, "device is offline or not exist") : null;
            switch (path[3])
            {
                case "specifications":
                    return Ok(device["specifications"]);
                case "status":
                    return Ok(device["status"]);
                case "commands":
                    foreach (JObject command in JObject.Parse(body)["commands"])
                    {
                        if (!TuyaDevice.TuyaDeviceServer.SetStatus(device, (string)command["code"], command["value"]))
                            return Fail(2008, "command or value not support");
                    }
                    return Ok(true);
            }
            return null;
        }

        public JObject IssueToken()
        {
            var token = new JObject
            {
                ["access_token"] = Guid.NewGuid().ToString("N"),
                ["refresh_token"] = Guid.NewGuid().ToString("N"),
                ["uid"] = Uid,
                ["expire_time"] = ExpireTime
            };
            _accessTokens[(string)token["access_token"]] = Now() + ExpireTime * 1000L;
            _refreshTokens.Add((string)token["refresh_token"]);
            return token;
        }

        string Sign(string text)
        {
            using (var hmac = new HMACSHA256(Encoding.ASCII.GetBytes(_secret)))
            {
                return BitConverter.ToString(hmac.ComputeHash(Encoding.ASCII.GetBytes(text))).Replace("-", "");
            }
        }

        static long Now()
        {
            return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        }

        static JObject Ok(object result)
        {
            return new JObject { ["success"] = true, ["result"] = JToken.FromObject(result) };
        }

        static JObject Fail(int code, string msg)
        {
            return new JObject { ["success"] = false, ["code"] = code, ["msg"] = msg };
        }
    }
}
