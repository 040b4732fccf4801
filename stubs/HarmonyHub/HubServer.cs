// Stand-in for a Harmony hub (a device): keeps activities, devices, the current activity and the sleep timer, on 127.0.0.1.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using HarmonyHub.Entities.Response;
using Newtonsoft.Json;

namespace HarmonyHub
{
    /// <summary>
    /// Answers HarmonyClient's requests, tells every connection when the activity or the sleep
    /// timer changes, and serves the activity images over HTTP GET on the same port.
    /// </summary>
    public class HubServer : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly object _lock = new object();
        private readonly List<StreamWriter> _connections = new List<StreamWriter>();
        private readonly HashSet<string> _tokens = new HashSet<string>();
        private Timer _sleepTimer;
        private DateTime _sleepEnd;
        private int _nextSleepTimerId = 1;

        public string Name { get; set; } = "Harmony Hub";
        public Config Config { get; } = new Config();
        public string CurrentActivity { get; private set; } = "-1";
        public int SleepTimerId { get; private set; } = -1;
        /// <summary>The actions of the keys pressed, oldest first.</summary>
        public List<string> KeysPressed { get; } = new List<string>();
        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

        /// <summary>A hub with a TV and an amplifier, their activities and PowerOff (-1).</summary>
        public HubServer(int port = 5222)
        {
            // Listens only on the loopback address, so only programs on this machine reach it,
            // while a real Harmony hub is a device reached at its own address on the home network.
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            string images = $"http://127.0.0.1:{Port}/";
            // The activities and devices are fixed here, while a real hub holds whatever
            // activities and devices were set up for it.
            Config.Activities.Add(new Activity { Id = "-1", Label = "PowerOff", BaseImageUri = images, SuggestedDisplay = "Off" });
            Config.Activities.Add(new Activity { Id = "1001", Label = "Watch TV", BaseImageUri = images, SuggestedDisplay = "Watch-TV" });
            Config.Activities.Add(new Activity { Id = "1002", Label = "Listen to Music", BaseImageUri = images, SuggestedDisplay = "Music" });
            Config.Devices.Add(NewDevice("101", "TV", new[] { "PowerOn", "PowerOff" }, new[] { "ChannelUp", "ChannelDown" }));
            Config.Devices.Add(NewDevice("102", "Amplifier", new[] { "VolumeUp", "VolumeDown", "Mute" }));
            new Thread(Accept) { IsBackground = true }.Start();
        }

        private static Device NewDevice(string id, string label, params string[][] groups) => new Device
        {
            Id = id,
            Label = label,
            ControlGroups = groups.Select(g => new ControlGroup
            {
                Functions = g.Select(c => new Function { Label = c, Action = JsonConvert.SerializeObject(new { command = c, deviceId = id }) }).ToList()
            }).ToList()
        };

        public static void Main(string[] args)
        {
            var hub = new HubServer(args.Length > 0 ? int.Parse(args[0]) : 5222);
            Console.WriteLine($"Harmony hub stand-in on 127.0.0.1:{hub.Port}");
            Thread.Sleep(Timeout.Infinite);
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    TcpClient c = _listener.AcceptTcpClient();
                    new Thread(() => Serve(c)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        private void Serve(TcpClient c)
        {
            using (c)
            {
                var stream = c.GetStream();
                var reader = new StreamReader(stream);
                var writer = new StreamWriter(stream) { AutoFlush = true, NewLine = "\n" };
                bool signedIn = false;
                try
                {
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        if (line.StartsWith("GET ")) { ServeImage(stream, line); return; }
                        string[] words = line.Split(new[] { ' ' }, 2);
                        string arg = words.Length > 1 ? words[1] : "";
                        string reply;
                        lock (_lock)
                        {
                            if (words[0] == "pair" || words[0] == "auth")
                            {
                                if (words[0] == "pair") { arg = Guid.NewGuid().ToString("N"); _tokens.Add(arg); }
                                signedIn = _tokens.Contains(arg);
                                if (signedIn) _connections.Add(writer);
                                reply = !signedIn ? "error unknown token" : words[0] == "pair" ? arg + " " + Name : "ok";
                            }
                            else reply = signedIn ? Answer(words[0], arg) : "error not paired";
                            writer.WriteLine("reply " + reply);
                        }
                    }
                }
                catch (IOException) { }
                finally { lock (_lock) _connections.Remove(writer); }
            }
        }

        private string Answer(string request, string arg)
        {
            switch (request)
            {
                case "config":
                    return JsonConvert.SerializeObject(Config);
                case "digest":
                    return JsonConvert.SerializeObject(new StateDigest { SleepTimerId = SleepTimerId });
                case "sleeptimer":
                    int left = int.Parse(arg) == SleepTimerId ? (int)Math.Ceiling((_sleepEnd - DateTime.UtcNow).TotalSeconds) : 0;
                    return JsonConvert.SerializeObject(new SleepTimer { Interval = Math.Max(left, 0) });
                case "start":
                    if (!Config.Activities.Any(a => a.Id == arg)) return "error unknown activity " + arg;
                    SetActivity(arg);
                    return "ok";
                case "sleep":
                    SetSleep(int.Parse(arg));
                    return "ok";
                case "key":
                    string action = arg.Split(new[] { ' ' }, 2)[1];
                    if (!Config.Devices.SelectMany(d => d.ControlGroups).SelectMany(g => g.Functions).Any(f => f.Action == action))
                        return "error unknown action";
                    KeysPressed.Add(action);
                    return "ok";
            }
            return "error unknown request " + request;
        }

        private void Tell(string line)
        {
            foreach (var w in _connections.ToList())
            {
                try { w.WriteLine(line); } catch (IOException) { _connections.Remove(w); }
            }
        }

        private void SetActivity(string id)
        {
            CurrentActivity = id;
            Tell("event activity " + id);
        }

        /// <summary>Seconds above 0 start a new timer that ends the activity; anything else cancels the timer.</summary>
        private void SetSleep(int seconds)
        {
            _sleepTimer?.Dispose();
            _sleepTimer = null;
            SleepTimerId = -1;
            if (seconds > 0)
            {
                SleepTimerId = _nextSleepTimerId++;
                _sleepEnd = DateTime.UtcNow.AddSeconds(seconds);
                _sleepTimer = new Timer(_ => { lock (_lock) { SetSleep(-1); SetActivity("-1"); } }, null, seconds * 1000, Timeout.Infinite);
            }
            Tell("event digest " + JsonConvert.SerializeObject(new StateDigest { SleepTimerId = SleepTimerId }));
        }

        /// <summary>Every activity image is the same small grey square.</summary>
        private static void ServeImage(Stream stream, string requestLine)
        {
            byte[] png = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAAAAAA6fptVAAAACklEQVR4nGNoAAAAggCBd81ytgAAAABJRU5ErkJggg==");
            bool found = requestLine.Contains("/Activity/Default/Act_");
            byte[] head = Encoding.ASCII.GetBytes((found ? "HTTP/1.1 200 OK" : "HTTP/1.1 404 Not Found") +
                "\r\nContent-Type: image/png\r\nContent-Length: " + (found ? png.Length : 0) + "\r\nConnection: close\r\n\r\n");
            stream.Write(head, 0, head.Length);
            if (found) stream.Write(png, 0, png.Length);
        }

        public void Dispose()
        {
            _listener.Stop();
            lock (_lock)
            {
                _sleepTimer?.Dispose();
                foreach (var w in _connections.ToList()) { try { w.BaseStream.Close(); } catch (IOException) { } }
            }
        }
    }
}
