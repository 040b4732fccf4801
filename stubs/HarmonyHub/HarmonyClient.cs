// Stand-in for the HarmonyHub client library: talks to the hub stand-in (HubServer) over TCP, one line a message.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using HarmonyHub.Entities.Response;
using Newtonsoft.Json;

namespace HarmonyHub
{
    /// <summary>
    /// A connection to a hub. Requests are answered in order by "reply ..." lines; "event ..."
    /// lines raise the events.
    /// </summary>
    public class HarmonyClient : IDisposable
    {
        private readonly TcpClient _tcp;
        private readonly StreamWriter _writer;
        private readonly BlockingCollection<string> _replies = new BlockingCollection<string>();
        private readonly SemaphoreSlim _requestLock = new SemaphoreSlim(1, 1);
        private volatile bool _disposed;

        public string Token { get; private set; }
        public string Name { get; private set; }

        public event EventHandler<string> OnActivityChanged;
        public event EventHandler OnConnectionClosed;
        public event EventHandler<StateDigest> OnStateDigest;

        private HarmonyClient(string ip, int port)
        {
            _tcp = new TcpClient();
            _tcp.Connect(ip, port);
            var stream = _tcp.GetStream();
            _writer = new StreamWriter(stream) { AutoFlush = true, NewLine = "\n" };
            var reader = new StreamReader(stream);
            new Thread(() => Listen(reader)) { IsBackground = true }.Start();
        }

        /// <summary>Connects with a token from an earlier pairing.</summary>
        public static HarmonyClient Create(string ip, string token, string name, int port)
        {
            var client = new HarmonyClient(ip, port);
            client.Request("auth " + token).GetAwaiter().GetResult();
            client.Token = token;
            client.Name = name;
            return client;
        }

        /// <summary>Pairs with the hub: it hands out a token and tells its name.</summary>
        public static async Task<HarmonyClient> Create(string ip, int port)
        {
            var client = new HarmonyClient(ip, port);
            string[] answer = (await client.Request("pair")).Split(new[] { ' ' }, 2);
            client.Token = answer[0];
            client.Name = answer[1];
            return client;
        }

        public async Task<Config> GetConfigAsync() => JsonConvert.DeserializeObject<Config>(await Request("config"));

        public async Task<StateDigest> GetStateDigestAsync() => JsonConvert.DeserializeObject<StateDigest>(await Request("digest"));

        public async Task<SleepTimer> GetSleepTimerInterval(int id) => JsonConvert.DeserializeObject<SleepTimer>(await Request("sleeptimer " + id));

        public Task StartActivityAsync(string id) => Request("start " + id);

        public Task SetSleepTimer(int seconds) => Request("sleep " + seconds);

        public Task SendKeyPressAsync(string action, int ms) => Request("key " + ms + " " + action);

        private async Task<string> Request(string line)
        {
            await _requestLock.WaitAsync();
            try
            {
                _writer.WriteLine(line);
                if (!_replies.TryTake(out string reply, TimeSpan.FromSeconds(10)) || reply == null)
                    throw new IOException("no answer from the hub to " + line.Split(' ')[0]);
                if (reply.StartsWith("error "))
                    throw new InvalidOperationException(reply.Substring(6));
                return reply;
            }
            finally { _requestLock.Release(); }
        }

        private void Listen(StreamReader reader)
        {
            try
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    if (line.StartsWith("reply ")) _replies.Add(line.Substring(6));
                    else if (line.StartsWith("event activity ")) OnActivityChanged?.Invoke(this, line.Substring(15));
                    else if (line.StartsWith("event digest ")) OnStateDigest?.Invoke(this, JsonConvert.DeserializeObject<StateDigest>(line.Substring(13)));
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            _replies.Add(null);
            if (!_disposed) OnConnectionClosed?.Invoke(this, EventArgs.Empty);
        }

        public void Dispose()
        {
            _disposed = true;
            _tcp.Close();
        }
    }
}
