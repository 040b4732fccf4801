// Stand-in for the MyQ cloud and its sign-in service on 127.0.0.1: hands out a bearer token for the one account's
// user name and password, keeps its gateway, doors and lamps, and moves a door to open or closed after a travel time.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MyQNet
{
    public class MyQCloud : StandIn.HttpStandIn, IDisposable
    {
        private readonly object _lock = new object();
        private readonly HashSet<string> _tokens = new HashSet<string>();
        /// <summary>
        /// A new account id is made each time the process starts, and requests under
        /// /api/v5.1/Accounts/ only match this id, so a client must read it again from /api/v5/My
        /// after a restart; the real service keeps the same id for an account.
        /// </summary>
        private readonly string _accountId = Guid.NewGuid().ToString("N");

        public string Username { get; set; } = "user@example.com";
        public string Password { get; set; } = "secret";
        public TimeSpan TravelTime { get; set; } = TimeSpan.FromSeconds(4);

        /// <summary>A gateway, a garage door (closed) and a lamp (off).</summary>
        public List<Device> Devices { get; } = new List<Device>
        {
            new Device { SerialNmuber = "GW0001", Name = "Gateway", DeviceFamily = "gateway" },
            new Device { SerialNmuber = "CG0001", Name = "Garage Door", DeviceFamily = "garagedoor", State = new DeviceState { DoorState = "closed" } },
            new Device { SerialNmuber = "LP0001", Name = "Garage Light", DeviceFamily = "lamp", State = new DeviceState { LampState = "off" } }
        };

        public MyQCloud(int port = 8090) : base(port)
        {
            Start();
        }

        /// <summary>Runs until killed; typed "devices", "door SERIAL STATE" or "lamp SERIAL on|off" show or change them.</summary>
        public static void Main(string[] args)
        {
            var cloud = new MyQCloud(args.Length > 0 ? int.Parse(args[0]) : 8090);
            cloud.Run($"MyQ cloud stand-in on {{0}}/, user {cloud.Username}, password {cloud.Password}", line =>
            {
                string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                lock (cloud._lock)
                {
                    Device device = words.Length > 2 ? cloud.Devices.FirstOrDefault(d => d.SerialNmuber == words[1]) : null;
                    if (words.Length > 0 && words[0] == "devices") cloud.Devices.ForEach(d => Console.WriteLine(JsonConvert.SerializeObject(d)));
                    else if (device == null) Console.WriteLine("devices | door SERIAL open|closed | lamp SERIAL on|off");
                    else if (words[0] == "door") device.State.DoorState = words[2];
                    else if (words[0] == "lamp") device.State.LampState = words[2];
                }
            });
        }

        protected override string Answer(HttpListenerRequest request, string body, HttpListenerResponse response)
        {
            object reply;
            lock (_lock) response.StatusCode = Answer(request, body, out reply);
            return reply == null ? null : JsonConvert.SerializeObject(reply);
        }

        private int Answer(HttpListenerRequest request, string body, out object reply)
        {
            reply = null;
            string path = request.Url.AbsolutePath;
            if (request.HttpMethod == "POST" && path == "/oauth/token")
            {
                var form = System.Web.HttpUtility.ParseQueryString(body);
                if (form["grant_type"] != "password" || form["username"] != Username || form["password"] != Password)
                {
                    reply = new { error = "invalid_grant", error_description = "wrong user name or password" };
                    return 401;
                }
                string token = Guid.NewGuid().ToString("N");
                _tokens.Add(token);
                // The reply gives an expires_in of 1800 seconds, but this stub never drops a token
                // from _tokens, so a token it hands out is accepted for as long as the process
                // runs; under OAuth 2.0, which the token reply follows, a token stops working once
                // that lifetime has passed.
                reply = new { access_token = token, token_type = "Bearer", expires_in = 1800 };
                return 200;
            }
            string auth = request.Headers["Authorization"] ?? "";
            if (!auth.StartsWith("Bearer ") || !_tokens.Contains(auth.Substring(7)))
                return 401;
            if (request.HttpMethod == "GET" && path == "/api/v5/My")
            {
                reply = new { Account = new { Id = _accountId } };
                return 200;
            }
            Match m = Regex.Match(path, "^/api/v5.1/Accounts/([^/]+)/Devices(?:/([^/]+)/actions)?$");
            if (!m.Success || m.Groups[1].Value != _accountId)
                return 404;
            if (request.HttpMethod == "GET" && !m.Groups[2].Success)
            {
                reply = new DevicesResponse { devices = Devices };
                return 200;
            }
            Device device = Devices.FirstOrDefault(d => d.SerialNmuber == m.Groups[2].Value);
            if (request.HttpMethod != "PUT" || device == null)
                return 404;
            return Act(device, (string)JObject.Parse(body)["action_type"]) ? 204 : 400;
        }

        /// <summary>A lamp turns on or off at once; a door is opening or closing for the travel time.</summary>
        private bool Act(Device device, string action)
        {
            if (device.IsLamp() && (action == "on" || action == "off"))
            {
                device.State.LampState = action;
                return true;
            }
            if (device.DeviceFamily != "garagedoor" || (action != "open" && action != "close"))
                return false;
            string end = action == "open" ? "open" : "closed";
            if (device.State.DoorState == end) return true;
            string moving = device.State.DoorState = action == "open" ? "opening" : "closing";
            System.Threading.Tasks.Task.Delay(TravelTime).ContinueWith(_ =>
            {
                lock (_lock) if (device.State.DoorState == moving) device.State.DoorState = end;
            });
            return true;
        }

        public void Dispose() => Stop();
    }
}
