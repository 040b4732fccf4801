/*
 * Runs an MQTT broker on a configurable IPv4 port, with optional user name and password checks
 * when clients connect, and keeps retained messages in a JSON file so they survive restarts. Start
 * builds the server and attaches four handlers before starting it: one validates connections, one
 * loads retained messages from the file, one rewrites the file whenever the retained set changes,
 * and one deletes the file when the set is cleared. Start and Stop both block the caller until the
 * asynchronous server call finishes. Stop does nothing if Start has never run.
 */
using MQTTnet;
using MQTTnet.Diagnostics.Logger;
using MQTTnet.Protocol;
using MQTTnet.Server;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace MqttBroker
{
    public class SimpleMqttBroker
    {
        private int _port;
        private string _storePath;
        private string _username;
        private string _password;

        private MqttServer _mqttServer;
        public MqttNetEventLogger Logger;

        /// <summary>
        /// This is false before Start runs, because _mqttServer is still null.
        /// </summary>
        public bool IsRunning => _mqttServer?.IsStarted ?? false;

        /// <summary>
        /// An empty username or password turns that check off, so with both empty any client can
        /// connect.
        /// </summary>
        public SimpleMqttBroker(int port = 1883, string storePath = "RetainedMessages.json", string username = "", string password = "")
        {
            _port = port;
            _storePath = storePath;
            _username = username;
            _password = password;
            Logger = new MqttNetEventLogger();
        }

        public void Start()
        {
            // 任意のポートを使用する
            var mqttFactory = new MqttServerFactory(Logger);
            var mqttServerOptions = new MqttServerOptionsBuilder()
                .WithDefaultEndpoint()
                .WithDefaultEndpointPort(_port)
                .WithDefaultEndpointBoundIPV6Address(IPAddress.None) // IPv6 は除外する
                .Build();

            _mqttServer = mqttFactory.CreateMqttServer(mqttServerOptions);

            _mqttServer.ValidatingConnectionAsync += e =>
            {
                // Each credential is checked on its own. For example, with username "a" and an
                // empty password, any password is accepted as long as the user name is "a". Both
                // failures set the same reason code, so the client cannot tell which value was
                // wrong.
                if (!string.IsNullOrEmpty(_username) && e.UserName != _username)
                {
                    e.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword;
                }

                if (!string.IsNullOrEmpty(_password) && e.Password != _password)
                {
                    e.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword;
                }
                return Task.CompletedTask;
            };

            // MQTT Broker
            _mqttServer.LoadingRetainedMessageAsync += (eventArgs) =>
            {
                // If the file or its directory is missing, LoadedRetainedMessages is never set and
                // the broker starts with no retained messages. Any other load error is printed and
                // also leaves it unset.
                try
                {
                    // 保存されているPublishを保持する(ローカルファイル保存しているので)
                    eventArgs.LoadedRetainedMessages = JsonConvert.DeserializeObject<List<MqttRetainedMessageModel>>(File.ReadAllText(_storePath))
                  .Select(m => m.ToApplicationMessage()).ToList();
                }
                catch (Exception ex)
                {
                    if (ex is FileNotFoundException || ex is DirectoryNotFoundException)
                    {
                        // ファイルが存在しない場合は初回起動
                        // ファイル保存場所が不正な場合

                    }
                    else
                    {
                        // 例外は発生しない。ロードしたときに何かのエラーが起こったらここに来る。
                        Console.WriteLine(ex);
                    }
                }
                return Task.CompletedTask;
            };

            _mqttServer.RetainedMessageChangedAsync += e =>
            {
                try
                {
                    // 保持するために配信した内容を　_storePath　を指定して保持する。

                    // serialize(シリアライズ)してStringに変換して、
                    string dataAsJson = JsonConvert.SerializeObject(e.StoredRetainedMessages.Select(MqttRetainedMessageModel.Create));
                    // The whole current retained set is serialized on every change, so the file is
                    // replaced each time rather than appended to.
                    var fileInfo = new FileInfo(_storePath);
                    // ディレクトリを作っておく
                    fileInfo.Directory.Create();
                    // ファイルに保存する。
                    File.WriteAllText(_storePath, dataAsJson);
                }
                catch (Exception ex)
                {

                    // 例外は発生しない。保持するにトライしたことがログに記載される。
                    Console.WriteLine(ex);
                }
                return Task.CompletedTask;
            };

            _mqttServer.RetainedMessagesClearedAsync += e =>
            {
                try
                {
                    // Deleting the file means the next load finds nothing and starts with an empty
                    // retained set.
                    File.Delete(_storePath);
                }
                catch (Exception ex)
                {
                    // 例外は発生しない。削除に失敗した場合はログに記載される。
                    Console.WriteLine(ex);
                }
                return Task.CompletedTask;
            };

            // Blocking on the task makes Start synchronous, and an exception from StartAsync
            // reaches the caller of Start.
            Task.Run(async () =>
            {
                // サーバーの起動処理
                await _mqttServer.StartAsync();
            }).GetAwaiter().GetResult();

        }

        public void Stop()
        {
            if (_mqttServer != null)
            {

                Task.Run(async () =>
                {
                    // サーバーストップ処理
                    await _mqttServer.StopAsync();
                }).GetAwaiter().GetResult();
            }
        }
    }
}
