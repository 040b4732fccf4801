// Stand-in for the HomeSeer server around its dashboard page (part 002): the server's globals,
// browser sessions with their change queues, its template engine (Scriban) and a web server on
// 127.0.0.1 that serves html/ and hands the dashboard page's posts to the page class. Devices
// come from the HS3 stand-in host's device store. It is no rebuild of the server.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;
using HomeSeer.PluginSdk.Logging;
using HomeSeer3.StandIn;
using HomeSeerAPI;
using HomeSeerMobile.Model.Dashboards.Widgets;
using Scheduler.Classes;
using Scriban;
using Scriban.Parsing;
using Scriban.Runtime;

namespace Scheduler
{
    /// <summary>One request as the server hands it to a page.</summary>
    public class StateObject
    {
        public NameValueCollection Headers = new NameValueCollection();
        public string Session = "";
    }

    /// <summary>One open browser page: the refs of the devices that changed since its last poll.</summary>
    public class Session
    {
        public ConcurrentQueue<int> ChangeQueue = new ConcurrentQueue<int>();
    }

    public static class Global_Vars
    {
        public static WebServer gWebServer = new WebServer();
        public static HomeSeerUtil.DashboardManager gDashboardManager;
        public static bool gKeepRecordings;
        public static bool gUploadRecordings;
    }

    public static class Global_Vars2
    {
        public static string gExePath = Environment.CurrentDirectory;
        /// <summary>The touch server object; none runs in the stand-in.</summary>
        public static object HST_Server;
    }

    public static class Global_Utils
    {
        static readonly List<string> users = new List<string>();

        /// <summary>Users are numbered from 1 in the order the server first meets them.</summary>
        public static int GetUserID(string user)
        {
            lock (users)
            {
                if (!users.Contains(user))
                    users.Add(user);
                return users.IndexOf(user) + 1;
            }
        }

        public static string FixPath(string path) => path.Replace('\\', Path.DirectorySeparatorChar);

        public static bool StringIsNullOrEmpty(ref string value) => string.IsNullOrEmpty(value);

        public static void WriteMon(string type, string message, string color, int priority, string source, int errorCode, bool toLog, int a, int b)
            => Console.WriteLine($"{DateTime.Now:HH:mm:ss} {source} [{type}] {message}");

        public static void WriteMon(ELogType type, string source, string message) => Console.WriteLine($"{DateTime.Now:HH:mm:ss} {source} [{type}] {message}");

        public static DeviceClass GetDeviceByRef(int dvRef) => StandInHost.Start(null).GetDeviceByRef(dvRef);

        /// <summary>Sets a device's value in the host, keeps it in the host's device store and tells every open page.</summary>
        public static void SetDeviceValue(int dvRef, double value)
        {
            StandInHost.Start(null).SetDeviceValueByRef(dvRef, value, true);
            StandInHost.Start(null).SaveEventsDevices();
            Global_UtilsHS4.functions.DeviceChanged(dvRef);
        }
    }

    public static class Global_UtilsHS4
    {
        public static class functions
        {
            /// <summary>The signed-in user of the request being handled; the stand-in has one.</summary>
            public static string user = "admin";
            public static string current_session = "";
            public static readonly ConcurrentDictionary<string, Session> SessionsList = new ConcurrentDictionary<string, Session>();

            public static HomeSeerMobile.Model.Dashboards.Dashboard dashboard_by_id(string id)
                => Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(user)).Dashboards().FirstOrDefault(d => d.Id == id);

            public static string NewSession()
            {
                var id = Guid.NewGuid().ToString("N");
                SessionsList[id] = new Session();
                return id;
            }

            public static void DeviceChanged(int dvRef)
            {
                foreach (var session in SessionsList.Values)
                    session.ChangeQueue.Enqueue(dvRef);
            }
        }
    }

    /// <summary>Serves html/ (each page a template) and hands posts to the dashboard page.</summary>
    public class WebServer : ITemplateLoader
    {
        readonly HttpListener listener = new HttpListener();
        public readonly SyvoNia.Web_UI_BootstrapDefault DashboardPage = new SyvoNia.Web_UI_BootstrapDefault();

        public string GetHeaderByName(ref StateObject state, string name) => state.Headers[name] ?? "";

        /// <summary>
        /// Renders a page template. The query's keys are its variables, beside the user's
        /// dashboards, cards and widgets, the host's devices and the page's session.
        /// </summary>
        public string TemplateFile(ref StateObject state, string template, string querystring, string title)
        {
            var globals = new ScriptObject();
            var query = HttpUtility.ParseQueryString(querystring ?? "");
            foreach (string key in query.Keys)
                if (key != null)
                    globals[key] = query[key];
            var dashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
            globals["session"] = state.Session;
            globals["edit_mode"] = dashboards.EditMode;
            globals.Import("dashboards", new Func<List<HomeSeerMobile.Model.Dashboards.Dashboard>>(dashboards.Dashboards));
            globals.Import("cards", new Func<string, List<Widget>>(id => dashboards.Widgets().Where(w => w.DashboardId == id).ToList()));
            globals.Import("widget", new Func<string, Widget>(dashboards.WidgetById));
            globals.Import("kind", new Func<Widget, string>(w => w.Type.ToString()));
            globals.Import("features", new Func<DeviceWidget, bool, List<DeviceWidget.FeatureProperties>>((w, temp) =>
                (temp && w.AllFeaturesTemp != null ? w.AllFeaturesTemp : w.AllFeatures.Values.ToList()).OrderBy(f => f.Order).ToList()));
            globals.Import("device", new Func<object, ScriptObject>(Device));
            globals.Import("devices", new Func<List<int>>(() => StandInHost.Start(null).Devices.Keys.ToList()));
            var context = new TemplateContext { TemplateLoader = this };
            context.PushGlobal(globals);
            var parsed = Template.Parse(template);
            if (parsed.HasErrors)
                throw new InvalidDataException(string.Join("; ", parsed.Messages));
            return parsed.Render(context);
        }

        static ScriptObject Device(object dvRef)
        {
            var dv = Global_Utils.GetDeviceByRef(Convert.ToInt32(dvRef));
            if (dv == null)
                return null;
            var host = StandInHost.Start(null);
            return new ScriptObject
            {
                ["ref"] = dv.Ref[host], ["name"] = dv.Name[host], ["value"] = dv.Value, ["status"] = dv.StatusText(),
                ["controls"] = host.CAPIGetControl(dv.Ref[host]).Select(c => new ScriptObject { ["label"] = c.Label, ["value"] = c.ControlValue }).ToList(),
            };
        }

        string ITemplateLoader.GetPath(TemplateContext context, SourceSpan callerSpan, string templateName)
            => Global_Utils.FixPath(Global_Vars2.gExePath + "\\html\\" + templateName);

        string ITemplateLoader.Load(TemplateContext context, SourceSpan callerSpan, string templatePath) => File.ReadAllText(templatePath);

        System.Threading.Tasks.ValueTask<string> ITemplateLoader.LoadAsync(TemplateContext context, SourceSpan callerSpan, string templatePath)
            => new System.Threading.Tasks.ValueTask<string>(File.ReadAllText(templatePath));

        public void Start(int port)
        {
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    var request = listener.GetContext();
                    ThreadPool.QueueUserWorkItem(_ => Handle(request));
                }
            }) { IsBackground = true }.Start();
        }

        /// <summary>A GET renders the html page with a new session; a POST goes to the dashboard page.</summary>
        void Handle(HttpListenerContext request)
        {
            var state = new StateObject { Headers = request.Request.Headers };
            string answer;
            try
            {
                if (request.Request.HttpMethod == "POST")
                {
                    var body = new StreamReader(request.Request.InputStream).ReadToEnd();
                    answer = DashboardPage.PostDashboard(ref state, body);
                    request.Response.ContentType = "application/json";
                }
                else
                {
                    var page = request.Request.Url.AbsolutePath.Trim('/');
                    state.Session = Global_UtilsHS4.functions.NewSession();
                    answer = TemplateFile(ref state, File.ReadAllText(Global_Utils.FixPath(Global_Vars2.gExePath + "\\html\\" + (page == "" ? "dashboard.html" : page))), request.Request.Url.Query.TrimStart('?'), "");
                    request.Response.ContentType = "text/html";
                }
            }
            catch (Exception ex)
            {
                request.Response.StatusCode = ex is FileNotFoundException || ex is DirectoryNotFoundException ? 404 : 500;
                answer = ex.Message;
            }
            var bytes = Encoding.UTF8.GetBytes(answer);
            request.Response.OutputStream.Write(bytes, 0, bytes.Length);
            request.Response.Close();
        }
    }

    /// <summary>
    /// The stand-in server's start: [port] (default 8090) and [folder of html/] (default the
    /// current folder). It then reads typed commands: devices | device NAME [thermostat|media|PARENT]
    /// | card DASHBOARD REF | set REF VALUE | quit.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            if (args.Length > 1)
                Global_Vars2.gExePath = args[1];
            Global_Vars.gDashboardManager = new HomeSeerUtil.DashboardManager(Path.Combine(Global_Vars2.gExePath, "Data"));
            var port = args.Length > 0 ? int.Parse(args[0]) : 8090;
            Global_Vars.gWebServer.Start(port);
            Console.WriteLine($"Dashboard page on http://127.0.0.1:{port}/dashboard.html");
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
                if (line.Trim() != "")
                    Console.Write(Execute(line.Trim().Split(' ')));
            // A running poll thread must not keep the server alive.
            Environment.Exit(0);
        }

        static string Execute(string[] words)
        {
            var host = StandInHost.Start(null);
            try
            {
                switch (words[0])
                {
                    case "device":
                        var dvRef = host.NewDeviceRef(words[1]);
                        var dv = host.GetDeviceByRef(dvRef);
                        var kind = words.Length > 2 ? words[2] : "";
                        dv.DeviceType_Set[host] = new DeviceTypeInfo_m.DeviceTypeInfo { Device_API = kind == "thermostat" ? (int)Enums.eCapabilities.CA_Thermostat : kind == "media" ? (int)Enums.eCapabilities.CA_Music : 0 };
                        if (int.TryParse(kind, out var parent))
                        {
                            dv.HSRelationship = Enums.eRelationship.Child;
                            dv.HSAssociatedDevices = new[] { parent };
                            var root = host.GetDeviceByRef(parent);
                            root.HSRelationship = Enums.eRelationship.Parent_Root;
                            root.HSAssociatedDevices = root.HSAssociatedDevices.Concat(new[] { dvRef }).ToArray();
                        }
                        foreach (var onOff in new[] { (0, "Off"), (100, "On") })
                            host.DeviceVSP_AddPair(dvRef, new VSVGPairs.VSPair(ePairStatusControl.Both) { PairType = VSVGPairs.VSVGPairType.SingleValue, Value = onOff.Item1, Status = onOff.Item2 });
                        host.SaveEventsDevices();
                        return dvRef + "\n";
                    case "card":
                        var user = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                        var device = host.GetDeviceByRef(int.Parse(words[2]));
                        var api = device.HSDeviceType?.Device_API;
                        Widget card = api == (int)Enums.eCapabilities.CA_Thermostat ? new ThermostatWidget(words[2]) : api == (int)Enums.eCapabilities.CA_Music ? new MediaWidget(words[2]) : (Widget)new DeviceWidget(words[2]);
                        card.Name = device.Name[host];
                        card.DashboardId = user.AddDashboard(words[1]).Id;
                        if (card is DeviceWidget features)
                            foreach (var feature in device.HSAssociatedDevices)
                                features.AllFeatures[feature.ToString()] = new DeviceWidget.FeatureProperties { Ref = feature, Order = features.AllFeatures.Count };
                        user.SaveWidget(card);
                        return card.Id + "\n";
                    case "set":
                        Global_Utils.SetDeviceValue(int.Parse(words[1]), double.Parse(words[2]));
                        return "";
                    case "devices":
                        return host.Execute("devices");
                    default:
                        return "commands: devices | device NAME [thermostat|media|PARENT] | card DASHBOARD REF | set REF VALUE | quit\n";
                }
            }
            catch (Exception ex)
            {
                return "error: " + ex.Message + "\n";
            }
        }
    }
}
