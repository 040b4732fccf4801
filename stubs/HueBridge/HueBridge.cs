// Stand-in for a Philips Hue bridge (and, with --deconz, a deCONZ gateway) on 127.0.0.1.
// It keeps lights, groups, sensors, scenes, rules, config and its user list in memory and answers
// the REST calls of the Hue API v1 that the plug-in makes; a deCONZ gateway also pushes changes
// over a websocket. The link button is pressed with the stdin command "link" (or PressLinkButton).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace HueBridgeStandIn
{
    /// <summary>
    /// Keeps every resource in the one State tree and serialises requests by locking it. Each HTTP
    /// request reaches Answer, which routes discovery paths, user creation and unauthorised config
    /// reads itself, then strips "api/USER" and hands the rest to Get, Post, Put or Delete. Those
    /// read or change State through Find, SetLight and Merge. With DeConz set, Start also opens a
    /// websocket listener whose port is written into config, AcceptSockets completes each
    /// handshake, and Push sends every change to the connected sockets. Get first runs Refresh so
    /// that group any_on and all_on follow the lights.
    /// </summary>
    public class HueBridge : StandIn.HttpStandIn
    {
        public readonly int Port;
        public readonly bool DeConz;
        public readonly JObject State;
        public int WebsocketPort;
        readonly List<Stream> sockets = new List<Stream>();
        TcpListener wsListener;
        DateTime linkUntil = DateTime.MinValue;
        int nextUser = 1;

        public HueBridge(int port, bool deconz = false) : base(port)
        {
            Port = port;
            DeConz = deconz;
            State = JObject.Parse(@"{
 'lights': {
  '1': {'state':{'on':false,'bri':254,'hue':8418,'sat':140,'xy':[0.4573,0.41],'ct':366,'alert':'none','effect':'none','colormode':'ct','reachable':true},'type':'Extended color light','name':'Hue color lamp 1','modelid':'LCT007','manufacturername':'Philips','uniqueid':'00:17:88:01:00:00:00:01-0b','swversion':'5.105.0.21169'},
  '2': {'state':{'on':true,'bri':127,'hue':46920,'sat':254,'xy':[0.1691,0.0441],'ct':153,'alert':'none','effect':'none','colormode':'hs','reachable':true},'type':'Extended color light','name':'Hue color lamp 2','modelid':'LCT007','manufacturername':'Philips','uniqueid':'00:17:88:01:00:00:00:02-0b','swversion':'5.105.0.21169'},
  '3': {'state':{'on':false,'bri':200,'alert':'none','reachable':true},'type':'Dimmable light','name':'Hue white lamp','modelid':'LWB010','manufacturername':'Philips','uniqueid':'00:17:88:01:00:00:00:03-0b','swversion':'1.46.13_r26312'}},
 'groups': {
  '1': {'name':'Living room','lights':['1','2'],'type':'Room','class':'Living room','state':{'all_on':false,'any_on':true},'action':{'on':true,'bri':127,'hue':46920,'sat':254,'xy':[0.1691,0.0441],'ct':153,'alert':'none','effect':'none','colormode':'hs'}}},
 'sensors': {
  '1': {'state':{'daylight':true,'lastupdated':'2026-01-01T08:00:00'},'config':{'on':true,'configured':true,'sunriseoffset':30,'sunsetoffset':-30},'name':'Daylight','type':'Daylight','modelid':'PHDL00','manufacturername':'Philips','swversion':'1.0'},
  '2': {'state':{'presence':false,'lastupdated':'2026-01-01T08:00:00'},'config':{'on':true,'battery':90,'reachable':true,'alert':'none','ledindication':false,'usertest':false,'sensitivity':2,'sensitivitymax':2},'name':'Hall motion','type':'ZLLPresence','modelid':'SML001','manufacturername':'Philips','swversion':'6.1.0.18912','uniqueid':'00:17:88:01:02:00:00:04-02-0406'},
  '3': {'state':{'temperature':2150,'lastupdated':'2026-01-01T08:00:00'},'config':{'on':true,'battery':90,'reachable':true,'alert':'none','ledindication':false,'usertest':false},'name':'Hall temperature','type':'ZLLTemperature','modelid':'SML001','manufacturername':'Philips','swversion':'6.1.0.18912','uniqueid':'00:17:88:01:02:00:00:04-02-0402'},
  '4': {'state':{'lightlevel':12000,'dark':false,'daylight':true,'lastupdated':'2026-01-01T08:00:00'},'config':{'on':true,'battery':90,'reachable':true,'alert':'none','tholddark':16000,'tholdoffset':7000,'ledindication':false,'usertest':false},'name':'Hall light level','type':'ZLLLightLevel','modelid':'SML001','manufacturername':'Philips','swversion':'6.1.0.18912','uniqueid':'00:17:88:01:02:00:00:04-02-0400'}},
 'scenes': {
  'sc1': {'name':'Relax','type':'LightScene','lights':['1','2'],'owner':'standinuser','recycle':false,'locked':false,'appdata':{},'picture':'','lastupdated':'2026-01-01T08:00:00','version':2,'lightstates':{'1':{'on':true,'bri':144,'ct':447},'2':{'on':true,'bri':144,'ct':447}}}},
 'rules': {}, 'schedules': {}, 'resourcelinks': {},
 'config': {'name':'Stand-in bridge','zigbeechannel':15,'bridgeid':'001788FFFE000001','mac':'00:17:88:00:00:01','dhcp':true,'ipaddress':'127.0.0.1','netmask':'255.0.0.0','gateway':'127.0.0.1','modelid':'BSB002','apiversion':'1.24.0','swversion':'1924001000','linkbutton':false,'portalservices':false,'portalstate':{'signedon':false},'localtime':'','touchlink':false,
  'swupdate':{'updatestate':0,'notify':false,'text':'','url':''},'swupdate2':{'state':'noupdates','checkforupdate':false,'bridge':{'state':'noupdates','lastinstall':''},'lastchange':''},'whitelist':{}}}");
            if (deconz)
            {
                var config = (JObject)State["config"];
                config["name"] = "Stand-in gateway";
                config["bridgeid"] = "00212EFFFF000001";
                config["mac"] = "00:21:2e:00:00:01";
                config["modelid"] = "deCONZ";
                config["devicename"] = "RaspBee";
                config["apiversion"] = "1.16.0";
                config["swversion"] = "2.5.0";
                config["updatechannel"] = "stable";
            }
        }

        public override void Start()
        {
            base.Start();
            if (DeConz)
            {
                wsListener = new TcpListener(IPAddress.Loopback, 0);
                wsListener.Start();
                WebsocketPort = ((IPEndPoint)wsListener.LocalEndpoint).Port;
                State["config"]["websocketport"] = WebsocketPort.ToString();
                new Thread(AcceptSockets) { IsBackground = true }.Start();
            }
        }

        public override void Stop()
        {
            base.Stop();
            if (wsListener != null) wsListener.Stop();
        }

        /// <summary>The link button stays pressed for 30 seconds, as on a bridge.</summary>
        public void PressLinkButton() { lock (State) linkUntil = DateTime.Now.AddSeconds(30); }

        protected override string Answer(HttpListenerRequest request, string body, HttpListenerResponse response)
        {
            string type = "application/json", reply;
            try
            {
                lock (State) reply = Answer(request.HttpMethod, request.Url.AbsolutePath, body, ref type);
            }
            catch (Exception ex) { reply = Error(2, request.Url.AbsolutePath, "body contains invalid json: " + ex.Message); }
            if (type == "application/json") reply = JToken.Parse(reply).ToString(Newtonsoft.Json.Formatting.None);
            response.ContentType = type;
            return reply;
        }

        static string Error(int type, string address, string description) =>
            new JArray(new JObject { ["error"] = new JObject { ["type"] = type, ["address"] = address, ["description"] = description } }).ToString();

        static JObject Success(JToken value) => new JObject { ["success"] = value };

        public string Answer(string method, string path, string body, ref string type)
        {
            var config = (JObject)State["config"];
            if (path == "/description.xml")
            {
                type = "text/xml";
                string serial = ((string)config["mac"]).Replace(":", "");
                return "<?xml version=\"1.0\"?><root xmlns=\"urn:schemas-upnp-org:device-1-0\"><URLBase>http://127.0.0.1:" + Port + "/</URLBase><device>" +
                    "<friendlyName>" + config["name"] + "</friendlyName><manufacturer>" + (DeConz ? "dresden elektronik" : "Royal Philips Electronics") + "</manufacturer>" +
                    "<manufacturerURL>" + (DeConz ? "http://www.dresden-elektronik.de" : "http://www.philips.com") + "</manufacturerURL>" +
                    "<modelName>" + config["modelid"] + "</modelName><serialNumber>" + serial + "</serialNumber><gatewayName>" + config["name"] + "</gatewayName></device></root>";
            }
            if (path == "/api/nupnp" || path == "/discover")
                return new JArray(new JObject { ["id"] = config["bridgeid"], ["internalipaddress"] = "127.0.0.1", ["internalport"] = Port }).ToString();
            var parts = path.Trim('/').Split('/').ToList();
            if (parts.Count == 0 || parts[0] != "api") return Error(3, path, "resource, " + path + ", not available");
            if (parts.Count == 1)
            {
                if (method != "POST") return Error(4, "/", "method, " + method + ", not available for resource, /");
                if (DateTime.Now > linkUntil) return Error(101, "", "link button not pressed");
                string user = "standinuser" + nextUser++ + Guid.NewGuid().ToString("N").Substring(0, 12);
                ((JObject)config["whitelist"])[user] = new JObject { ["last use date"] = Now(), ["create date"] = Now(), ["name"] = (string)JObject.Parse(body)["devicetype"] };
                return new JArray(Success(new JObject { ["username"] = user })).ToString();
            }
            bool known = ((JObject)config["whitelist"]).ContainsKey(parts[1]);
            if (!known)
            {
                if (parts.Count == 3 && parts[2] == "config" || parts.Count == 2 && parts[1] == "config")
                    return new JObject(config.Properties().Where(p => new[] { "name", "bridgeid", "mac", "modelid", "apiversion", "swversion", "datastoreversion", "replacesbridgeid" }.Contains(p.Name))).ToString();
                return Error(1, "/" + string.Join("/", parts.Skip(2)), "unauthorized user");
            }
            parts.RemoveRange(0, 2);
            string address = "/" + string.Join("/", parts);
            if (method == "GET") return Get(parts, address);
            JObject input = body.Trim() == "" ? new JObject() : JObject.Parse(body);
            if (method == "DELETE") return Delete(parts, address);
            if (method == "POST") return Post(parts, address, input);
            return Put(parts, address, input);
        }

        string Get(List<string> parts, string address)
        {
            Refresh();
            if (parts.Count == 0) return (DeConz ? DeConzScenes(State.DeepClone(), 0) : State).ToString();
            if (parts[0] == "capabilities")
            {
                JObject Free(int total, string resource) => new JObject { ["available"] = total - State[resource].Count() };
                var sensors = Free(250, "sensors");
                sensors["clip"] = Free(250, "sensors");
                sensors["zll"] = Free(64, "sensors");
                sensors["zgp"] = Free(64, "sensors");
                var scenes = Free(200, "scenes");
                scenes["lightstates"] = new JObject { ["available"] = 2048 - State["scenes"].Sum(s => s.First["lightstates"]?.Count() ?? 0) };
                var rules = Free(250, "rules");
                rules["actions"] = new JObject { ["available"] = 1000 - State["rules"].Sum(r => r.First["actions"]?.Count() ?? 0) };
                return new JObject { ["lights"] = Free(63, "lights"), ["sensors"] = sensors, ["groups"] = Free(64, "groups"), ["scenes"] = scenes, ["rules"] = rules }.ToString();
            }
            // GET /lights/new or /sensors/new gives only a lastscan of the current time here, and
            // a POST with an empty body starts no search. A bridge scans for new devices and lists
            // any that it finds.
            if (parts.Count == 2 && parts[1] == "new") return new JObject { ["lastscan"] = Now() }.ToString();
            JToken item = Find(parts);
            if (item == null) return Error(3, address, "resource, " + address + ", not available");
            if (DeConz && parts.Count < 3 && parts[0] == "scenes") item = DeConzScenes(item.DeepClone(), parts.Count);
            return item.ToString();
        }

        /// <summary>A deCONZ gateway lists a scene's lights as their states, each with its id.</summary>
        static JToken DeConzScenes(JToken item, int depth)
        {
            var scenes = depth == 0 ? (JObject)item["scenes"] : depth == 1 ? (JObject)item : new JObject { ["scene"] = item };
            foreach (var scene in scenes.Properties().Select(p => (JObject)p.Value))
            {
                scene["lights"] = new JArray(scene["lights"].Select(id => { var light = new JObject { ["id"] = id }; light.Merge(scene["lightstates"]?[(string)id]); return light; }));
                scene.Remove("lightstates");
            }
            return item;
        }

        JToken Find(List<string> parts)
        {
            JToken item = State;
            foreach (string p in parts)
            {
                if (parts[0] == "groups" && p == "0" && item == State["groups"]) { item = new JObject { ["name"] = "All lights", ["lights"] = new JArray(((JObject)State["lights"]).Properties().Select(x => x.Name)), ["action"] = new JObject() }; continue; }
                item = item is JObject o && o.ContainsKey(p) ? o[p] : null;
                if (item == null) return null;
            }
            return item;
        }

        string Delete(List<string> parts, string address)
        {
            JToken item = Find(parts);
            if (item == null || parts.Count < 2) return Error(3, address, "resource, " + address + ", not available");
            item.Parent.Remove();
            if (parts[0] == "lights")
                foreach (var g in ((JObject)State["groups"]).Properties())
                    ((JArray)g.Value["lights"]).Where(l => (string)l == parts[1]).ToList().ForEach(l => l.Remove());
            Push("deleted", parts[0], parts[1], null);
            return new JArray(Success(address + " deleted")).ToString();
        }

        string Post(List<string> parts, string address, JObject input)
        {
            if (parts.Count != 1 || !(State[parts[0]] is JObject collection)) return Error(3, address, "resource, " + address + ", not available");
            if ((parts[0] == "lights" || parts[0] == "sensors") && !input.HasValues)
                return new JArray(Success(new JObject { [address] = "Searching for new devices" })).ToString();
            int id = 1;
            while (collection.ContainsKey(id.ToString())) id++;
            if (parts[0] == "groups")
            {
                input["type"] = input["type"] ?? "LightGroup";
                input["action"] = new JObject { ["on"] = false, ["bri"] = 0, ["alert"] = "none" };
                input["lights"] = input["lights"] ?? new JArray();
            }
            // This stub records the first user in the whitelist as the rule's owner, whichever
            // user sent the request. A bridge records the user who created the rule.
            if (parts[0] == "rules") { input["created"] = Now(); input["status"] = "enabled"; input["timestriggered"] = 0; input["lasttriggered"] = "none"; input["owner"] = ((JObject)State["config"]["whitelist"]).Properties().First().Name; }
            collection[id.ToString()] = input;
            return new JArray(Success(new JObject { ["id"] = id.ToString() })).ToString();
        }

        string Put(List<string> parts, string address, JObject input)
        {
            var result = new JArray();
            if (parts.Count == 1 && parts[0] == "config")
            {
                if (input["linkbutton"]?.Value<bool>() == true) PressLinkButton();
                Merge((JObject)State["config"], input, address, result);
                return result.ToString();
            }
            if (parts.Count == 2 && parts[0] == "scenes" && Find(parts) == null)
            {
                input["lightstates"] = new JObject();
                State["scenes"][parts[1]] = input;
                return new JArray(Success(new JObject { ["id"] = parts[1] })).ToString();
            }
            if (parts.Count == 5 && parts[0] == "scenes" && parts[2] == "lights")
            {
                var scene = Find(parts.Take(2).ToList()) as JObject;
                if (scene == null) return Error(3, address, "resource, " + address + ", not available");
                var states = (JObject)(scene["lightstates"] ?? (scene["lightstates"] = new JObject()));
                states[parts[3]] = input;
                foreach (var p in input.Properties()) result.Add(Success(new JObject { [address + "/" + p.Name] = p.Value }));
                return result.ToString();
            }
            if (parts.Count == 3 && parts[0] == "groups" && parts[2] == "action")
            {
                var group = Find(parts.Take(2).ToList());
                if (group == null) return Error(3, address, "resource, " + address + ", not available");
                if (input["scene"] != null)
                {
                    var scene = State["scenes"][(string)input["scene"]];
                    if (scene == null) return Error(7, address + "/scene", "invalid value, " + input["scene"] + ", for parameter, scene");
                    foreach (var ls in ((JObject)(scene["lightstates"] ?? new JObject())).Properties()) SetLight(ls.Name, (JObject)ls.Value, null);
                    return new JArray(Success(new JObject { [address + "/scene"] = input["scene"] })).ToString();
                }
                foreach (var light in group["lights"]) SetLight((string)light, input, null);
                if (parts[1] != "0") Merge((JObject)group["action"], input, address, result); else foreach (var p in input.Properties()) result.Add(Success(new JObject { [address + "/" + p.Name] = p.Value }));
                Push("changed", "groups", parts[1], null);
                return result.ToString();
            }
            if (parts.Count == 3 && parts[0] == "lights" && parts[2] == "state")
            {
                if (Find(parts.Take(2).ToList()) == null) return Error(3, address, "resource, " + address + ", not available");
                if (State["lights"][parts[1]]["state"]["on"]?.Value<bool>() == false && input["on"] == null && input.Properties().Any(p => p.Name != "alert"))
                    return Error(201, address + "/" + input.Properties().First().Name, "parameter, " + input.Properties().First().Name + ", is not modifiable. Device is set to off.");
                SetLight(parts[1], input, result);
                return result.ToString();
            }
            var target = Find(parts) as JObject;
            if (target == null) return Error(3, address, "resource, " + address + ", not available");
            Merge(target, input, address, result);
            Push("changed", parts[0], parts[1], parts.Count == 3 ? parts[2] : null);
            return result.ToString();
        }

        /// <summary>Applies a state change to one light, with the _inc forms and a transition of no length.</summary>
        void SetLight(string id, JObject input, JArray result)
        {
            var light = State["lights"][id];
            if (light == null) return;
            var state = (JObject)light["state"];
            foreach (var p in input.Properties())
            {
                string name = p.Name;
                JToken value = p.Value;
                // transitiontime is dropped, so every change takes effect at once. A bridge fades
                // to the new state over transitiontime tenths of a second.
                if (name == "transitiontime" || name == "scene") continue;
                if (name.EndsWith("_inc"))
                {
                    name = name.Substring(0, name.Length - 4);
                    int max = name == "hue" ? 65535 : name == "ct" ? 500 : 254, min = name == "ct" ? 153 : name == "bri" ? 1 : 0;
                    value = Math.Max(min, Math.Min(max, (state[name]?.Value<int>() ?? 0) + value.Value<int>()));
                }
                // Every alert ends at once here, so the state always reads "none"; on a bridge a
                // select or lselect alert stays in the state while the light flashes.
                if (name == "alert" && (string)value != "none") value = "none";
                state[name] = value;
                if (name == "hue" || name == "sat") state["colormode"] = "hs";
                if (name == "xy") state["colormode"] = "xy";
                if (name == "ct") state["colormode"] = "ct";
                if (result != null) result.Add(Success(new JObject { ["/lights/" + id + "/state/" + p.Name] = p.Value }));
            }
            Push("changed", "lights", id, null);
        }

        static void Merge(JObject target, JObject input, string address, JArray result)
        {
            foreach (var p in input.Properties())
            {
                // An attribute the resource does not have is refused, as a bridge does (error 6).
                if (!target.ContainsKey(p.Name)) { result?.Add(JArray.Parse(Error(6, address + "/" + p.Name, "parameter, " + p.Name + ", not available"))[0]); continue; }
                if (p.Value is JObject sub && target[p.Name] is JObject inner) Merge(inner, sub, address + "/" + p.Name, null);
                else target[p.Name] = p.Value;
                result?.Add(Success(new JObject { [address + "/" + p.Name] = p.Value }));
            }
        }

        /// <summary>Group states follow their lights: any_on and all_on.</summary>
        void Refresh()
        {
            foreach (var g in ((JObject)State["groups"]).Properties())
            {
                var on = g.Value["lights"].Select(l => State["lights"][(string)l]?["state"]?["on"]?.Value<bool>() == true).ToList();
                g.Value["state"] = new JObject { ["all_on"] = on.Count > 0 && on.All(x => x), ["any_on"] = on.Any(x => x) };
            }
            State["config"]["localtime"] = Now();
            State["config"]["UTC"] = DateTime.UtcNow.ToString("s");
        }

        static string Now() => DateTime.Now.ToString("s");

        void AcceptSockets()
        {
            while (true)
            {
                TcpClient client;
                try { client = wsListener.AcceptTcpClient(); } catch { return; }
                var stream = client.GetStream();
                var reader = new StreamReader(stream);
                string line, key = null;
                while (!string.IsNullOrEmpty(line = reader.ReadLine()))
                    if (line.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase)) key = line.Substring(18).Trim();
                string accept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                byte[] hello = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
                stream.Write(hello, 0, hello.Length);
                lock (sockets) sockets.Add(stream);
            }
        }

        /// <summary>A deCONZ gateway tells its websocket clients of each change.</summary>
        void Push(string e, string resource, string id, string part)
        {
            if (!DeConz || sockets.Count == 0) return;
            var message = new JObject { ["t"] = "event", ["e"] = e, ["r"] = resource, ["id"] = id };
            var item = State[resource]?[id];
            if (item != null && e == "changed") message[part ?? "state"] = item[part ?? "state"];
            byte[] text = Encoding.UTF8.GetBytes(message.ToString(Newtonsoft.Json.Formatting.None));
            var frame = new List<byte> { 0x81 };
            if (text.Length < 126) frame.Add((byte)text.Length); else { frame.Add(126); frame.Add((byte)(text.Length >> 8)); frame.Add((byte)text.Length); }
            frame.AddRange(text);
            lock (sockets)
                foreach (var s in sockets.ToList())
                    try { s.Write(frame.ToArray(), 0, frame.Count); } catch { sockets.Remove(s); }
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 && int.TryParse(args[0], out int p) ? p : 8081;
            var bridge = new HueBridge(port, args.Contains("--deconz"));
            bridge.Start();
            Console.WriteLine((bridge.DeConz ? "deCONZ gateway" : "Hue bridge") + " stand-in on http://127.0.0.1:" + port + "/ (type 'link' to press the link button, 'quit' to stop)");
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
                if (line.Trim() == "link") { bridge.PressLinkButton(); Console.WriteLine("link button pressed for 30 seconds"); }
            bridge.Stop();
        }
    }
}
