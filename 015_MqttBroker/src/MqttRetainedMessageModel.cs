/*
 * Converts between MQTTnet's application message and a plain object with settable properties, so a
 * retained message can be held as data and rebuilt later. Create copies the topic, payload, QoS,
 * content type, response topic and correlation data out of a message. ToApplicationMessage feeds
 * the same fields back through the message builder.
 */
using MQTTnet;
using MQTTnet.Protocol;
using System.Buffers;

namespace MqttBroker
{
    /// <summary>
    /// A retained message in the form SimpleMqttBroker writes to and reads from its JSON file.
    /// </summary>
    public class MqttRetainedMessageModel
    {
        public string Topic { get; set; }
        /// <summary>
        /// Payload is held as a byte array because Create flattens the message's payload buffer
        /// with ToArray.
        /// </summary>
        public byte[] Payload { get; set; }
        public MqttQualityOfServiceLevel QualityOfServiceLevel { get; set; }
        public string ContentType { get; set; }
        public string ResponseTopic { get; set; }
        public byte[] CorrelationData { get; set; }

        public static MqttRetainedMessageModel Create(MqttApplicationMessage message)
        {
            return new MqttRetainedMessageModel
            {
                Topic = message.Topic,
                Payload = message.Payload.ToArray(),
                QualityOfServiceLevel = message.QualityOfServiceLevel,
                ContentType = message.ContentType,
                ResponseTopic = message.ResponseTopic,
                CorrelationData = message.CorrelationData
            };
        }

        public MqttApplicationMessage ToApplicationMessage()
        {
            // The retain flag is always set, so a rebuilt message goes out as retained whatever
            // flag the captured message carried.
            return new MqttApplicationMessageBuilder()
                .WithTopic(Topic)
                .WithPayload(Payload)
                .WithQualityOfServiceLevel(QualityOfServiceLevel)
                .WithContentType(ContentType)
                .WithResponseTopic(ResponseTopic)
                .WithCorrelationData(CorrelationData)
                .WithRetainFlag()
                .Build();
        }
    }
}
