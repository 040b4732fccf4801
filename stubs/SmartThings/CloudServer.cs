// Stand-in for the SmartThings cloud (its REST API v1) and for the sign-in page that hands out a
// personal access token. It serves 127.0.0.1 only, keeps locations, rooms, scenes, devices and
// device status in memory (loaded from home.json), applies device commands and scene actions to
// that status, and pages its lists with _links.next.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using STApi;

namespace SmartThingsCloud
{
    public class CloudServer : StandIn.HttpStandIn
    {
        class CloudError : Failure
        {
            public CloudError(int code, string name, string message)
                : base(code, message, new JObject { ["error"] = new JObject { ["code"] = name, ["message"] = message } }.ToString(Formatting.None)) { }
        }

        private readonly JObject _home;
        private readonly HashSet<string> _tokens = new HashSet<string>();
        private readonly Dictionary<string, STCapability> _capabilities = new STCapabilities().Capabilities;
        private readonly object _lock = new object();

        /// <summary>
        /// Items per page of every list.
        /// </summary>
        public int PageSize { get; set; } = 200;

        public CloudServer(int port, string homeFile = null) : base(port)
        {
            _home = JObject.Parse(File.ReadAllText(homeFile ?? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "home.json")));
        }

        /// <summary>
        /// The sign-in: a new personal access token that the API accepts from now on.
        /// </summary>
        public string IssueToken()
        {
            lock (_lock)
            {
                var token = Guid.NewGuid().ToString();
                _tokens.Add(token);
                return token;
            }
        }

        /// <summary>
        /// A copy of a device's status: component, capability, attribute, then value and unit.
        /// </summary>
        public JToken Status(string deviceId)
        {
            lock (_lock)
            {
                return _home["status"][deviceId].DeepClone();
            }
        }

        /// <summary>
        /// Changes an attribute as the device itself would report it.
        /// </summary>
        public void SetAttribute(string deviceId, string component, string capability, string attribute, JToken value)
        {
            lock (_lock)
            {
                var status = (JObject)_home["status"][deviceId][component];
                Set((JObject)(status[capability] ?? (status[capability] = new JObject())), attribute, value);
            }
        }

        protected override string Answer(HttpListenerRequest request, string body, HttpListenerResponse response)
        {
            lock (_lock) return Route(request, body).ToString(Formatting.None);
        }

        protected override Failure Fault(Exception e) => new CloudError(400, "BadRequest", e.Message);

        private JToken Route(HttpListenerRequest request, string body)
        {
            var path = request.Url.AbsolutePath.TrimEnd('/').Split('/');
            var query = HttpUtility.ParseQueryString(request.Url.Query);
            var id = path.Length > 3 ? path[3] : null;
            var route = request.HttpMethod + " " + string.Join("/", path.Select((p, i) => i == 3 ? "{id}" : p));
            if (route == "POST /tokens")
            {
                return new JObject { ["token"] = IssueToken() };
            }

            var auth = request.Headers["Authorization"] ?? "";
            if (!auth.StartsWith("Bearer ") || !_tokens.Contains(auth.Substring(7)))
            {
                throw new CloudError(401, "Unauthorized", "Missing or invalid personal access token");
            }
            switch (route)
            {
                case "GET /v1/locations":
                    return Page(request, query, Items("locations", query));
                case "GET /v1/locations/{id}/rooms":
                    Find("locations", "locationId", id);
                    return Page(request, query, Items("rooms", query).Where(r => (string)r["locationId"] == id));
                case "GET /v1/scenes":
                    return Page(request, query, Items("scenes", query));
                case "POST /v1/scenes/{id}/execute":
                    foreach (var action in Find("scenes", "sceneId", id)["actions"])
                    {
                        Apply((string)action["deviceId"], action);
                    }
                    return new JObject { ["status"] = "success" };
                case "GET /v1/devices":
                    return Page(request, query, Items("devices", query));
                case "GET /v1/devices/{id}/status":
                    Find("devices", "deviceId", id);
                    return new JObject { ["components"] = _home["status"][id] };
                case "POST /v1/devices/{id}/commands":
                    var commands = JObject.Parse(body)["commands"];
                    foreach (var command in commands)
                    {
                        Apply(id, command);
                    }
                    return new JObject { ["results"] = new JArray(commands.Select(c => new JObject { ["id"] = Guid.NewGuid().ToString(), ["status"] = "ACCEPTED" })) };
                default:
                    throw new CloudError(404, "NotFound", "No such resource: " + route);
            }
        }

        /// <summary>
        /// The items of a list whose own fields match every query parameter that names one.
        /// </summary>
        private IEnumerable<JObject> Items(string list, NameValueCollection query)
        {
            // A query parameter that names no field of an item, such as capability, filters
            // nothing here, while the SmartThings API filters the device list by capability.
            return _home[list].Children<JObject>().Where(item =>
                query.AllKeys.Where(k => k != null && item[k] != null).All(k => query.GetValues(k).Contains((string)item[k])));
        }

        private JObject Find(string list, string idName, string id)
        {
            var item = _home[list].Children<JObject>().FirstOrDefault(i => (string)i[idName] == id);
            if (item == null)
            {
                throw new CloudError(404, "NotFound", list + " has no " + id);
            }
            return item;
        }

        private JObject Page(HttpListenerRequest request, NameValueCollection query, IEnumerable<JObject> items)
        {
            var all = items.ToList();
            int page = Convert.ToInt32(query["page"] ?? "0");
            var reply = new JObject { ["items"] = new JArray(all.Skip(page * PageSize).Take(PageSize)) };
            if ((page + 1) * PageSize < all.Count)
            {
                query["page"] = (page + 1).ToString();
                reply["_links"] = new JObject { ["next"] = new JObject { ["href"] = Url + request.Url.AbsolutePath + "?" + query } };
            }
            return reply;
        }

        /// <summary>
        /// A command without arguments sets the capability's attribute that lists the command's
        /// name among its values (switch "on"); setX(value) sets attribute x, keeping its unit, and
        /// setX({a, b}) sets attributes a and b.
        /// </summary>
        private void Apply(string deviceId, JToken command)
        {
            var device = Find("devices", "deviceId", deviceId);
            var component = (string)command["component"] ?? "main";
            var capability = (string)command["capability"];
            var name = (string)command["command"];
            var args = command["arguments"] as JArray ?? new JArray();
            if (!device["components"].Any(c => (string)c["id"] == component && c["capabilities"].Any(cap => (string)cap["id"] == capability)))
            {
                throw new CloudError(422, "ConstraintViolationError", deviceId + " has no capability " + component + "/" + capability);
            }
            var status = (JObject)_home["status"][deviceId][component];
            var capStatus = (JObject)(status[capability] ?? (status[capability] = new JObject()));
            STCapability definition;
            if (args.Count == 0 && _capabilities.TryGetValue(capability, out definition) &&
                definition.attributes.Any(a => a.Value.schema?.properties?.value?.enum_?.Contains(name) == true))
            {
                Set(capStatus, definition.attributes.First(a => a.Value.schema?.properties?.value?.enum_?.Contains(name) == true).Key, name);
            }
            else if (args.Count > 0 && name.StartsWith("set") && name.Length > 3)
            {
                if (args[0] is JObject map)
                {
                    foreach (var p in map.Properties())
                    {
                        Set(capStatus, p.Name, p.Value);
                    }
                }
                else
                {
                    Set(capStatus, char.ToLower(name[3]) + name.Substring(4), args[0]);
                }
            }
            else
            {
                // Any other command is refused here with 422, for example a command without
                // arguments whose name is no value of an attribute, or one with arguments whose
                // name does not start with set, while the SmartThings API accepts the commands
                // that a capability defines.
                throw new CloudError(422, "ConstraintViolationError", "Unsupported command " + capability + "." + name);
            }
        }

        private static void Set(JObject capStatus, string attribute, JToken value)
        {
            var state = capStatus[attribute] as JObject;
            if (state == null)
            {
                capStatus[attribute] = state = new JObject();
            }
            state["value"] = value.DeepClone();
        }
    }
}
