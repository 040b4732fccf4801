/*
 * Holds the plug-in's one shared instance. Init reads its settings from the plug-in's INI file,
 * runs an MQTT broker in process and connects a Zigbee2MQTT client to that broker. HS must be set
 * first, because every setting is read through it. Shutdown undoes Init's steps in reverse order.
 * The Zigbee2MQTT installation check and the writing of the broker address into its configuration
 * run on a pool thread, so Init returns before they finish.
 */
using HomeSeer.PluginSdk;
using MqttBroker;
using System;
using System.Threading.Tasks;
using Zigbee2MqttNet;

namespace HSPI_ZigbeePlus
{
    /// <summary>
    /// Shared state of the plug-in: its settings, the MQTT broker that Zigbee2MQTT connects to,
    /// the Zigbee2MQTT process and the client that follows the bridge over MQTT.
    /// </summary>
    internal class Controller
    {
        /// <summary>
        /// Created lazily by GetInstance and null until the first call.
        /// </summary>
        private static Controller s_objSingletonInstance = null;
        private static readonly Object s_objLock = new Object();
        public const string PLUGIN_NAME_SHORT = "ZigbeePlus";
        public const string PLUGIN_ID = PLUGIN_NAME_SHORT;

        private const string INI_SECTION_Z2M = "ZIGBEE2MQTT";
        private const string INI_SECTION_MQTT = "MQTT";
        private const string RETAINED_MESSAGES_FILE = "./Data/ZigbeePlus/RetainedMessages.json";

        private SimpleMqttBroker _mqttBroker;
        private string _mqttUsername;
        private string _mqttPassword;

        public static Controller GetInstance()
        {
            if (s_objSingletonInstance == null)
            {
                // The second null check inside the lock stops two threads that both saw null from
                // creating two instances.
                lock (s_objLock)
                {
                    if (s_objSingletonInstance == null)
                    {
                        s_objSingletonInstance = new Controller();
                    }
                }
            }

            return s_objSingletonInstance;
        }

        private Controller()
        {
        }

        /// <summary>
        /// Must be set before Init, which reads every setting through it.
        /// </summary>
        public IHsController HS { get; set; }

        public string IniFile { get; } = PLUGIN_NAME_SHORT + ".ini";

        public Z2MServer Zigbee2MqttServer { get; private set; }

        public Zigbee2MqttClient Zigbee2MqttClient { get; private set; }

        /// <summary>True when Zigbee2MQTT runs on another machine, at Zigbee2MqttIpAddress.</summary>
        public bool Zigbee2MqttExternal { get; private set; }

        public string Zigbee2MqttIpAddress { get; private set; }

        public string Zigbee2MqttAuthToken { get; private set; }

        public string Zigbee2MqttBaseTopic { get; private set; }

        public string MqttBrokerIpAddress { get; private set; }

        public int MqttBrokerPort { get; private set; }

        /// <summary>
        /// Reads the settings, starts the broker and the bridge client, then checks the
        /// Zigbee2MQTT installation in the background and points its configuration at the broker.
        /// </summary>
        public void Init()
        {
            Logger.Init();
            // Convert.ToBoolean accepts only true or false, in any letter case, and throws
            // FormatException otherwise; Convert.ToInt32 below likewise throws on a non-numeric
            // port.
            Zigbee2MqttExternal = Convert.ToBoolean(HS.GetINISetting(INI_SECTION_Z2M, "external", "false", IniFile));
            Zigbee2MqttIpAddress = HS.GetINISetting(INI_SECTION_Z2M, "ip_address", "", IniFile);
            Zigbee2MqttAuthToken = HS.GetINISetting(INI_SECTION_Z2M, "auth_token", "", IniFile);
            Zigbee2MqttBaseTopic = HS.GetINISetting(INI_SECTION_Z2M, "base_topic", "zigbee2mqtt", IniFile);
            MqttBrokerIpAddress = HS.GetINISetting(INI_SECTION_MQTT, "ip_address", "127.0.0.1", IniFile);
            MqttBrokerPort = Convert.ToInt32(HS.GetINISetting(INI_SECTION_MQTT, "port", "1883", IniFile));
            _mqttUsername = HS.GetINISetting(INI_SECTION_MQTT, "username", "", IniFile);
            _mqttPassword = HS.GetINISetting(INI_SECTION_MQTT, "password", "", IniFile);

            _mqttBroker = new SimpleMqttBroker(MqttBrokerPort, RETAINED_MESSAGES_FILE, _mqttUsername, _mqttPassword);
            _mqttBroker.Start();
            Logger.LogInfo($"MQTT broker listening on port {MqttBrokerPort}");

            Zigbee2MqttClient = new Zigbee2MqttClient(MqttBrokerIpAddress, MqttBrokerPort, Zigbee2MqttBaseTopic, _mqttUsername, _mqttPassword);
            // Blocks Init until the connection completes; a failure surfaces here wrapped in an
            // AggregateException.
            Zigbee2MqttClient.ConnectAsync().Wait();

            Zigbee2MqttServer = new Z2MServer();
            // The task is not awaited, so a failure in the check or in the configuration write
            // never reaches Init.
            Task.Run(() =>
            {
                Zigbee2MqttServer.CheckInstallation();
                Zigbee2MqttServer.SetMqttServer($"mqtt://{MqttBrokerIpAddress}:{MqttBrokerPort}", _mqttUsername, _mqttPassword);
            });
        }

        public void Shutdown()
        {
            // The null-conditional calls let Shutdown run even if Init never created these
            // objects; the logger is shut last so the steps before it can still log.
            Zigbee2MqttServer?.Stop();
            Zigbee2MqttClient?.DisconnectAsync().Wait();
            _mqttBroker?.Stop();
            Logger.Shut();
        }
    }
}
