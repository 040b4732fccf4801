/*
 * Integration tests that run SimpleMqttBroker on a free loopback port and talk to it through real
 * MQTTnet clients. One test checks that a connection succeeds only with the user name and password
 * given to the constructor. The other publishes a retained message, restarts the broker on the
 * same store path and expects a new subscriber to receive that message. It then clears the message
 * and checks the stored file. Each test stops the broker in a finally block, so a failed assertion
 * still releases the port.
 */
using MqttBroker;
using MQTTnet;
using MQTTnet.Protocol;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

public class SimpleMqttBrokerTests
{
    /// <summary>
    /// Binding to port 0 lets the OS choose an unused port, which is read back and then released so
    /// the broker can bind it.
    /// </summary>
    static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    /// <summary>
    /// Opens a fresh client with the given credentials and returns the connect result code the
    /// broker answered with.
    /// </summary>
    static async Task<MqttClientConnectResultCode> Connect(int port, string user, string password)
    {
        var client = new MqttClientFactory().CreateMqttClient();
        var result = await client.ConnectAsync(new MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", port).WithCredentials(user, password).Build());
        return result.ResultCode;
    }

    [Fact]
    public async Task ClientsConnectWithTheConfiguredCredentialsOnly()
    {
        int port = FreePort();
        var broker = new SimpleMqttBroker(port, Path.GetTempFileName(), "hs", "secret");
        broker.Start();
        try
        {
            Assert.True(broker.IsRunning);
            Assert.Equal(MqttClientConnectResultCode.Success, await Connect(port, "hs", "secret"));
            Assert.Equal(MqttClientConnectResultCode.BadUserNameOrPassword, await Connect(port, "hs", "wrong"));
            Assert.Equal(MqttClientConnectResultCode.BadUserNameOrPassword, await Connect(port, "other", "secret"));
        }
        finally { broker.Stop(); }
    }

    [Fact]
    public async Task RetainedMessagesSurviveARestartThroughTheFile()
    {
        int port = FreePort();
        // The GUID folder does not exist yet, so the File.Exists check below relies on the broker
        // creating that directory when it writes the file.
        string store = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "retained.json");
        var broker = new SimpleMqttBroker(port, store);
        broker.Start();
        var publisher = new MqttClientFactory().CreateMqttClient();
        await publisher.ConnectAsync(new MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", port).Build());
        await publisher.PublishAsync(new MqttApplicationMessageBuilder().WithTopic("z2m/bridge/state").WithPayload("online")
            .WithRetainFlag().WithQualityOfServiceLevel(MqttQualityOfServiceLevel.AtLeastOnce).Build());
        await publisher.DisconnectAsync();
        // Stopping the broker is expected to leave the retained message in the store file, which
        // is checked before a second broker starts on the same port and path.
        broker.Stop();
        Assert.True(File.Exists(store));

        broker = new SimpleMqttBroker(port, store);
        broker.Start();
        try
        {
            var received = new TaskCompletionSource<string>();
            var subscriber = new MqttClientFactory().CreateMqttClient();
            subscriber.ApplicationMessageReceivedAsync += e =>
            {
                received.TrySetResult(e.ApplicationMessage.Topic + "=" + Encoding.UTF8.GetString(e.ApplicationMessage.Payload));
                return Task.CompletedTask;
            };
            await subscriber.ConnectAsync(new MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", port).Build());
            await subscriber.SubscribeAsync("z2m/#");
            // The wait is capped at ten seconds, so a missing retained message fails the test
            // instead of hanging it.
            Assert.Equal("z2m/bridge/state=online", await received.Task.WaitAsync(TimeSpan.FromSeconds(10)));

            // An empty retained message clears the topic; once none are left the file holds an empty list.
            await subscriber.PublishAsync(new MqttApplicationMessageBuilder().WithTopic("z2m/bridge/state").WithRetainFlag().Build());
            // The delay gives the broker time to apply the clearing publish and rewrite the file
            // before the file is read.
            await Task.Delay(500);
            Assert.Equal("[]", File.ReadAllText(store));
        }
        finally { broker.Stop(); }
    }
}
