// Stand-in for the LifxNet library: one message of the LIFX LAN protocol (header and payload), as the client and the bulb stand-in send and receive it.
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;

namespace LifxNet
{
    /// <summary>The message types of the LIFX LAN protocol that are used here.</summary>
    internal static class MessageType
    {
        public const ushort GetService = 2, StateService = 3, SetPower = 21, GetLabel = 23, StateLabel = 25,
            GetVersion = 32, StateVersion = 33, Acknowledgement = 45, LightGet = 101, LightSetColor = 102,
            LightState = 107, GetInfrared = 120, StateInfrared = 121, SetInfrared = 122;
    }

    /// <summary>
    /// A 36-byte header (frame, frame address, protocol header; little-endian) and the payload.
    /// A tagged message (target all zero) is meant for every device that gets it.
    /// </summary>
    internal class Packet
    {
        private const int HeaderSize = 36;
        public bool Tagged;
        public uint Source;
        public byte[] Target = new byte[8];
        public bool AckRequired;
        public bool ResRequired;
        public byte Sequence;
        public ushort Type;
        public byte[] Payload = new byte[0];

        public byte[] ToBytes()
        {
            var data = new byte[HeaderSize + Payload.Length];
            BitConverter.GetBytes((ushort)data.Length).CopyTo(data, 0);
            // protocol 1024, addressable, tagged
            BitConverter.GetBytes((ushort)(1024 | 1 << 12 | (Tagged ? 1 << 13 : 0))).CopyTo(data, 2);
            BitConverter.GetBytes(Source).CopyTo(data, 4);
            Array.Copy(Target, 0, data, 8, 8);
            data[22] = (byte)((ResRequired ? 1 : 0) | (AckRequired ? 2 : 0));
            data[23] = Sequence;
            BitConverter.GetBytes(Type).CopyTo(data, 32);
            Payload.CopyTo(data, HeaderSize);
            return data;
        }

        public static Packet Parse(byte[] data)
        {
            if (data.Length < HeaderSize || BitConverter.ToUInt16(data, 0) != data.Length || (BitConverter.ToUInt16(data, 2) & 0xFFF) != 1024)
                throw new FormatException("not a LIFX message");
            return new Packet
            {
                Tagged = (BitConverter.ToUInt16(data, 2) & 1 << 13) != 0,
                Source = BitConverter.ToUInt32(data, 4),
                Target = data.Skip(8).Take(8).ToArray(),
                ResRequired = (data[22] & 1) != 0,
                AckRequired = (data[22] & 2) != 0,
                Sequence = data[23],
                Type = BitConverter.ToUInt16(data, 32),
                Payload = data.Skip(HeaderSize).ToArray()
            };
        }

        /// <summary>Hands each LIFX message that comes to the socket, with its sender, to handle (others are dropped), until the socket is disposed.</summary>
        public static async Task Receive(UdpClient socket, Func<bool> disposed, Action<Packet, IPEndPoint> handle)
        {
            while (true)
            {
                UdpReceiveResult received;
                Packet packet;
                try
                {
                    received = await socket.ReceiveAsync();
                    packet = Parse(received.Buffer);
                }
                catch (FormatException) { continue; }
                catch (Exception) when (!disposed()) { continue; }
                catch (Exception) { return; }
                handle(packet, received.RemoteEndPoint);
            }
        }
    }
}
