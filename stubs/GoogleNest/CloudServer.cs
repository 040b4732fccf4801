// Stand-in for the Google Nest cloud: the Smart Device Management API (devices, structures and
// device commands) and the OAuth token endpoint that hands out and refreshes tokens. It serves
// 127.0.0.1 only, keeps the structures and devices in memory (loaded from home.json), applies
// commands to the thermostats' traits and works out their HVAC status from them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace GoogleNestCloud
{
    public class CloudServer : StandIn.HttpStandIn
    {
        class CloudError : Failure
        {
            public CloudError(int code, string status, string message)
                : base(code, message, new JObject { ["error"] = new JObject { ["code"] = code, ["message"] = message, ["status"] = status } }.ToString(Formatting.None))
            {
            }
        }

        private const string Traits = "sdm.devices.traits.";
        private readonly JObject _home;
        private readonly HashSet<string> _codes = new HashSet<string>();
        private readonly HashSet<string> _refreshTokens = new HashSet<string>();
        private readonly HashSet<string> _accessTokens = new HashSet<string>();
        private readonly object _lock = new object();

        /// <summary>Every device command received, as "ID COMMAND PARAMS".</summary>
        public List<string> Commands { get; } = new List<string>();

        public CloudServer(int port, string homeFile = null) : base(port)
        {
            _home = JObject.Parse(File.ReadAllText(homeFile ?? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "home.json")));
        }

        /// <summary>The sign-in: an authorization code that the token endpoint takes once.</summary>
        public string IssueCode()
        {
            lock (_lock)
            {
                string code = "4/" + Guid.NewGuid().ToString("N");
                _codes.Add(code);
                return code;
            }
        }

        /// <summary>The user takes the access back: every token handed out stops working.</summary>
        public void Revoke()
        {
            lock (_lock)
            {
                _refreshTokens.Clear();
                _accessTokens.Clear();
            }
        }

        /// <summary>A copy of one trait of a device ("hallway-1", "ThermostatMode").</summary>
        public JObject Trait(string deviceId, string trait)
        {
            lock (_lock) return (JObject)Device(deviceId)["traits"][Traits + trait].DeepClone();
        }

        /// <summary>Changes a trait field as the device itself would report it.</summary>
        public void SetTrait(string deviceId, string trait, string field, JToken value)
        {
            lock (_lock)
            {
                JObject traits = (JObject)Device(deviceId)["traits"];
                ((JObject)traits[Traits + trait])[field] = value;
                UpdateHvacStatus(traits);
            }
        }

        private JObject Device(string id) =>
            _home["devices"].Cast<JObject>().FirstOrDefault(d => (string)d["name"] == "devices/" + id)
            ?? throw new CloudError(404, "NOT_FOUND", "Device not found: " + id);

        protected override string Answer(HttpListenerRequest request, string body, HttpListenerResponse response)
        {
            lock (_lock) return Route(request, body).ToString(Formatting.None);
        }

        protected override Failure Fault(Exception e) => new CloudError(400, "INVALID_ARGUMENT", e.Message);

        private JToken Route(HttpListenerRequest request, string body)
        {
            string path = request.Url.AbsolutePath;
            if (request.HttpMethod == "POST" && path == "/token")
            {
                return Token(HttpUtility.ParseQueryString(body));
            }

            string auth = request.Headers["Authorization"] ?? "";
            if (!auth.StartsWith("Bearer ") || !_accessTokens.Contains(auth.Substring(7)))
            {
                throw new CloudError(401, "UNAUTHENTICATED", "Request had invalid authentication credentials.");
            }
            string[] p = path.Split('/');
            if (p.Length < 5 || p[1] != "v1" || p[2] != "enterprises")
            {
                throw new CloudError(404, "NOT_FOUND", "Unknown path " + path);
            }
            string enterprise = "enterprises/" + p[3] + "/";
            if (request.HttpMethod == "GET" && p.Length == 5 && p[4] == "structures")
            {
                return new JObject { ["structures"] = new JArray(_home["structures"].Select(s => Named(s, enterprise))) };
            }
            if (request.HttpMethod == "GET" && p.Length == 5 && p[4] == "devices")
            {
                return new JObject { ["devices"] = new JArray(_home["devices"].Select(d => Named(d, enterprise))) };
            }
            if (request.HttpMethod == "POST" && p.Length == 6 && p[4] == "devices" && p[5].EndsWith(":executeCommand"))
            {
                string id = p[5].Substring(0, p[5].Length - ":executeCommand".Length);
                JObject command = JObject.Parse(body);
                Commands.Add(id + " " + command["command"] + " " + (command["params"] ?? new JObject()).ToString(Formatting.None));
                Execute(Device(id), (string)command["command"], (JObject)command["params"] ?? new JObject());
                return new JObject { ["results"] = new JObject() };
            }
            throw new CloudError(404, "NOT_FOUND", "Unknown path " + path);
        }

        /// <summary>The OAuth token endpoint: exchanges a code once, and refreshes with a refresh token until revoked.</summary>
        private JToken Token(System.Collections.Specialized.NameValueCollection form)
        {
            var reply = new JObject { ["token_type"] = "Bearer", ["expires_in"] = 3599 };
            switch (form["grant_type"])
            {
                case "authorization_code":
                    if (!_codes.Remove(form["code"] ?? ""))
                        throw TokenError("Malformed auth code.");
                    reply["refresh_token"] = "1//" + Guid.NewGuid().ToString("N");
                    _refreshTokens.Add((string)reply["refresh_token"]);
                    break;
                case "refresh_token":
                    if (!_refreshTokens.Contains(form["refresh_token"] ?? ""))
                        throw TokenError("Token has been expired or revoked.");
                    break;
                default:
                    throw new CloudError(400, "INVALID_ARGUMENT", "unsupported_grant_type");
            }
            reply["access_token"] = "ya29." + Guid.NewGuid().ToString("N");
            _accessTokens.Add((string)reply["access_token"]);
            return reply;
        }

        private static CloudError TokenError(string description)
        {
            var e = new CloudError(400, "", description);
            e.Body = new JObject { ["error"] = "invalid_grant", ["error_description"] = description }.ToString(Formatting.None);
            return e;
        }

        /// <summary>A copy of a structure or device with its own and its parents' names under the enterprise.</summary>
        private static JToken Named(JToken item, string enterprise)
        {
            JToken copy = item.DeepClone();
            copy["name"] = enterprise + copy["name"];
            foreach (JToken relation in copy["parentRelations"] ?? new JArray())
                relation["parent"] = enterprise + relation["parent"];
            return copy;
        }

        private void Execute(JObject device, string command, JObject param)
        {
            JObject traits = (JObject)device["traits"];
            string[] name = command.Replace("sdm.devices.commands.", "").Split('.');
            JObject trait = (JObject)traits[Traits + name[0]]
                ?? throw new CloudError(400, "INVALID_ARGUMENT", "Command not supported by this device: " + command);
            switch (command.Replace("sdm.devices.commands.", ""))
            {
                case "ThermostatMode.SetMode":
                case "ThermostatEco.SetMode":
                    if (!trait["availableModes"].Values<string>().Contains((string)param["mode"]))
                        throw new CloudError(400, "INVALID_ARGUMENT", "Unsupported mode " + param["mode"]);
                    trait["mode"] = param["mode"];
                    break;
                case "Fan.SetTimer":
                    trait["timerMode"] = param["timerMode"];
                    break;
                case "ThermostatTemperatureSetpoint.SetHeat":
                    RequireMode(traits, "HEAT");
                    trait["heatCelsius"] = param["heatCelsius"];
                    break;
                case "ThermostatTemperatureSetpoint.SetCool":
                    RequireMode(traits, "COOL");
                    trait["coolCelsius"] = param["coolCelsius"];
                    break;
                case "ThermostatTemperatureSetpoint.SetRange":
                    RequireMode(traits, "HEATCOOL");
                    if ((double)param["heatCelsius"] > (double)param["coolCelsius"])
                        throw new CloudError(400, "INVALID_ARGUMENT", "heatCelsius is above coolCelsius");
                    trait["heatCelsius"] = param["heatCelsius"];
                    trait["coolCelsius"] = param["coolCelsius"];
                    break;
                default:
                    throw new CloudError(400, "INVALID_ARGUMENT", "Unknown command " + command);
            }
            UpdateHvacStatus(traits);
        }

        /// <summary>Setpoints change only in their own thermostat mode and outside eco mode.</summary>
        private static void RequireMode(JObject traits, string mode)
        {
            if ((string)traits[Traits + "ThermostatMode"]?["mode"] != mode || (string)traits[Traits + "ThermostatEco"]?["mode"] == "MANUAL_ECO")
                throw new CloudError(400, "FAILED_PRECONDITION", "Thermostat is not in " + mode + " mode.");
        }

        /// <summary>Heats below the heat setpoint and cools above the cool setpoint, as the mode allows; the eco setpoints rule in eco mode.</summary>
        private static void UpdateHvacStatus(JObject traits)
        {
            if (traits[Traits + "ThermostatHvac"] == null) return;
            string mode = (string)traits[Traits + "ThermostatMode"]?["mode"] ?? "OFF";
            JToken setpoints = (string)traits[Traits + "ThermostatEco"]?["mode"] == "MANUAL_ECO"
                ? traits[Traits + "ThermostatEco"] : traits[Traits + "ThermostatTemperatureSetpoint"];
            double ambient = (double)traits[Traits + "Temperature"]["ambientTemperatureCelsius"];
            string status = "OFF";
            if ((mode == "HEAT" || mode == "HEATCOOL") && ambient < ((double?)setpoints["heatCelsius"] ?? double.MinValue))
                status = "HEATING";
            else if ((mode == "COOL" || mode == "HEATCOOL") && ambient > ((double?)setpoints["coolCelsius"] ?? double.MaxValue))
                status = "COOLING";
            traits[Traits + "ThermostatHvac"]["status"] = status;
        }
    }
}
