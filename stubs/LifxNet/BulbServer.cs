// Stand-in for LIFX bulbs (devices): answers the LIFX LAN protocol on 127.0.0.1 and keeps each bulb's power, colour, kelvin and infrared.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace LifxNet
{
    public class Bulb
    {
        public byte[] Target { get; }
        public string MacAddressName { get; }
        public string Label { get; set; }
        public uint Product { get; set; }
        public ushort Power { get; set; }
        public ushort Hue { get; set; }
        public ushort Saturation { get; set; }
        public ushort Brightness { get; set; } = 65535;
        public ushort Kelvin { get; set; } = 3500;
        public ushort Infrared { get; set; }
        /// <summary>A bulb that is not online answers nothing.</summary>
        public bool Online { get; set; } = true;

        public Bulb(string macAddressName, string label, uint product)
        {
            MacAddressName = macAddressName;
            Target = macAddressName.Split(':').Select(b => Convert.ToByte(b, 16)).Concat(new byte[2]).ToArray();
            Label = label;
            Product = product;
        }

        public override string ToString() =>
            $"{MacAddressName} {Label}: {(Power > 0 ? "on" : "off")} hue {Hue} saturation {Saturation} brightness {Brightness} kelvin {Kelvin} infrared {Infrared}{(Online ? "" : " (unplugged)")}";
    }

    /// <summary>
    /// All bulbs share one UDP port: a tagged GetService is answered by each bulb, any other
    /// message by the bulb its target names. Set messages are acknowledged when asked.
    /// </summary>
    public class BulbServer : IDisposable
    {
        private readonly UdpClient _socket;
        private readonly object _lock = new object();
        private bool _disposed;

        /// <summary>A colour bulb with infrared and a white bulb.</summary>
        public List<Bulb> Bulbs { get; } = new List<Bulb>
        {
            new Bulb("d0:73:d5:00:00:01", "Porch", 29),
            new Bulb("d0:73:d5:00:00:02", "Hall", 10)
        };
        /// <summary>Each Set message received, as "MAC TYPE", oldest first.</summary>
        public List<string> Commands { get; } = new List<string>();
        public TextWriter Log { get; set; }
        public int Port => ((IPEndPoint)_socket.Client.LocalEndPoint).Port;

        public BulbServer(int port = 56700)
        {
            // Exclusive, so that a second stand-in on the same port fails instead of sharing it.
            _socket = new UdpClient(AddressFamily.InterNetwork) { ExclusiveAddressUse = true };
            _socket.Client.Bind(new IPEndPoint(IPAddress.Loopback, port));
            Task.Run(Receive);
        }

        /// <summary>Runs the bulbs until killed; typed "bulbs", "power MAC on|off", "unplug MAC" or "plug MAC" show or change them.</summary>
        public static void Main(string[] args)
        {
            var server = new BulbServer(args.Length > 0 ? int.Parse(args[0]) : 56700) { Log = Console.Out };
            Console.WriteLine($"LIFX bulb stand-in on 127.0.0.1:{server.Port}");
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                lock (server._lock)
                {
                    Bulb bulb = words.Length > 1 ? server.Bulbs.FirstOrDefault(b => b.MacAddressName == words[1]) : null;
                    if (words.Length > 0 && words[0] == "bulbs") server.Bulbs.ForEach(Console.WriteLine);
                    else if (bulb == null) Console.WriteLine("bulbs | power MAC on|off | unplug MAC | plug MAC");
                    else if (words[0] == "power" && words.Length > 2) bulb.Power = (ushort)(words[2] == "on" ? 65535 : 0);
                    else if (words[0] == "unplug" || words[0] == "plug") bulb.Online = words[0] == "plug";
                }
            }
            Thread.Sleep(Timeout.Infinite);
        }

        private Task Receive() => Packet.Receive(_socket, () => _disposed, (request, from) =>
        {
            lock (_lock)
            {
                foreach (Bulb bulb in Bulbs.Where(b => b.Online && (request.Tagged || b.Target.SequenceEqual(request.Target))))
                    Answer(bulb, request, from);
            }
        });

        private void Answer(Bulb bulb, Packet request, IPEndPoint from)
        {
            byte[] p = request.Payload;
            switch (request.Type)
            {
                case MessageType.GetService:
                    Send(bulb, request, from, MessageType.StateService, new byte[] { 1 }.Concat(BitConverter.GetBytes((uint)Port)).ToArray());
                    return;
                case MessageType.GetLabel:
                    Send(bulb, request, from, MessageType.StateLabel, Label(bulb));
                    return;
                case MessageType.GetVersion:
                    Send(bulb, request, from, MessageType.StateVersion, BitConverter.GetBytes(1u).Concat(BitConverter.GetBytes(bulb.Product)).Concat(new byte[4]).ToArray());
                    return;
                case MessageType.LightGet:
                    Send(bulb, request, from, MessageType.LightState, new[] { bulb.Hue, bulb.Saturation, bulb.Brightness, bulb.Kelvin, (ushort)0, bulb.Power }
                        .SelectMany(BitConverter.GetBytes).Concat(Label(bulb)).Concat(new byte[8]).ToArray());
                    return;
                case MessageType.GetInfrared:
                    Send(bulb, request, from, MessageType.StateInfrared, BitConverter.GetBytes(bulb.Infrared));
                    return;
                case MessageType.SetPower:
                    bulb.Power = BitConverter.ToUInt16(p, 0);
                    break;
                case MessageType.LightSetColor:
                    bulb.Hue = BitConverter.ToUInt16(p, 1);
                    bulb.Saturation = BitConverter.ToUInt16(p, 3);
                    bulb.Brightness = BitConverter.ToUInt16(p, 5);
                    bulb.Kelvin = BitConverter.ToUInt16(p, 7);
                    break;
                case MessageType.SetInfrared:
                    bulb.Infrared = BitConverter.ToUInt16(p, 0);
                    break;
                default:
                    return;
            }
            string command = $"{bulb.MacAddressName} {(request.Type == MessageType.SetPower ? "SetPower" : request.Type == MessageType.SetInfrared ? "SetInfrared" : "SetColor")}";
            Commands.Add(command);
            Log?.WriteLine($"{command} -> {bulb}");
            if (request.AckRequired) Send(bulb, request, from, MessageType.Acknowledgement, new byte[0]);
        }

        private static byte[] Label(Bulb bulb)
        {
            var label = new byte[32];
            byte[] text = Encoding.UTF8.GetBytes(bulb.Label);
            Array.Copy(text, label, Math.Min(32, text.Length));
            return label;
        }

        private void Send(Bulb bulb, Packet request, IPEndPoint to, ushort type, byte[] payload)
        {
            byte[] data = new Packet { Source = request.Source, Target = bulb.Target, Sequence = request.Sequence, Type = type, Payload = payload }.ToBytes();
            _socket.Send(data, data.Length, to);
        }

        public void Dispose()
        {
            _disposed = true;
            _socket.Close();
        }
    }
}
