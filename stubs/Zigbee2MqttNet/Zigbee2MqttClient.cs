// Stand-in for the Zigbee2MqttNet client library (not served by any registry here): only the
// members that 012_HSPIZigbeePlus calls. It subscribes through MQTTnet to the bridge topics that
// Zigbee2MQTT publishes under its base topic.
using MQTTnet;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Text;
using System.Threading.Tasks;
using Zigbee2MqttNet.Events;

namespace Zigbee2MqttNet
{
    public class Zigbee2MqttClient
    {
        private readonly IMqttClient _mqttClient = new MqttClientFactory().CreateMqttClient();
        private readonly MqttClientOptions _options;
        private readonly string _baseTopic;

        public event EventHandler<BridgeStateEventArgs> BridgeStateEvent;

        /// <summary>The last message on {base}/bridge/info, null until one arrives.</summary>
        public BridgeInfo BridgeInfo { get; private set; }

        public Zigbee2MqttClient(string server, int port, string baseTopic, string username, string password)
        {
            _baseTopic = baseTopic;
            _options = new MqttClientOptionsBuilder().WithTcpServer(server, port).WithCredentials(username, password).Build();
            _mqttClient.ApplicationMessageReceivedAsync += e =>
            {
                string payload = Encoding.UTF8.GetString(e.ApplicationMessage.Payload);
                if (e.ApplicationMessage.Topic == $"{_baseTopic}/bridge/info")
                {
                    BridgeInfo = JsonConvert.DeserializeObject<BridgeInfo>(payload);
                }
                else if (e.ApplicationMessage.Topic == $"{_baseTopic}/bridge/state")
                {
                    // The state comes as {"state":"online"} or, from older bridges, as the bare word.
                    string state = payload.TrimStart().StartsWith("{") ? (string)JObject.Parse(payload)["state"] : payload;
                    BridgeStateEvent?.Invoke(this, new BridgeStateEventArgs { State = state });
                }
                return Task.CompletedTask;
            };
        }

        public async Task ConnectAsync()
        {
            await _mqttClient.ConnectAsync(_options);
            await _mqttClient.SubscribeAsync($"{_baseTopic}/bridge/#");
        }

        public Task DisconnectAsync() => _mqttClient.DisconnectAsync();
    }

    public class BridgeInfo
    {
        public string Version { get; set; }
        public BridgeConfig Config { get; set; }
    }

    public class BridgeConfig
    {
        public FrontendConfig Frontend { get; set; }
    }

    public class FrontendConfig
    {
        public int Port { get; set; }
    }
}

namespace Zigbee2MqttNet.Events
{
    public class BridgeStateEventArgs : EventArgs
    {
        public string State { get; set; }
    }
}
