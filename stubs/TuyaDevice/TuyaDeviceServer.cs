// Stand-in for Tuya devices on the LAN, protocol 3.3, on 127.0.0.1:6668: reads a control frame
// (0x55AA ... CRC32 ... 0xAA99), decrypts its payload (AES-128-ECB) with the local key of the
// device it names, applies the data points to that device's status and answers with a return
// code. Each device lists its data points in "dps" (number to function code).
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;

namespace TuyaDevice
{
    public class TuyaDeviceServer : IDisposable
    {
        public const int Port = 6668;
        const uint Control = 7;
        readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, Port);
        readonly JArray _devices;

        public TuyaDeviceServer(JArray devices)
        {
            _devices = devices;
        }

        public void Start()
        {
            _listener.Start();
            _listener.BeginAcceptTcpClient(OnClient, null);
        }

        void OnClient(IAsyncResult result)
        {
            try
            {
                using (var client = _listener.EndAcceptTcpClient(result))
                {
                    _listener.BeginAcceptTcpClient(OnClient, null);
                    Serve(client.GetStream());
                }
            }
            catch (Exception) { }
        }

        public void Dispose()
        {
            _listener.Stop();
        }

        /// <summary>
        /// Sets one status of a device after checking it against the device's function definition.
        /// </summary>
        public static bool SetStatus(JObject device, string code, JToken value)
        {
            var function = device["specifications"]["functions"].FirstOrDefault(f => (string)f["code"] == code);
            var status = device["status"].FirstOrDefault(s => (string)s["code"] == code);
            if (function == null || status == null) return false;
            var values = JObject.Parse((string)function["values"]);
            switch (((string)function["type"]).ToLower())
            {
                case "boolean":
                    if (value.Type != JTokenType.Boolean) return false;
                    break;
                case "integer":
                    if (value.Type != JTokenType.Integer || (long)value < (long)values["min"] || (long)value > (long)values["max"]) return false;
                    break;
                case "enum":
                    if (!values["range"].Any(r => (string)r == (string)value)) return false;
                    break;
                case "json":
                    if (value.Type == JTokenType.Object) value = value.ToString(Newtonsoft.Json.Formatting.None);
                    break;
            }
            status["value"] = value;
            return true;
        }

        /// <summary>
        /// Each connection is served for one frame and then closed by OnClient, while a real Tuya
        /// device keeps its connection open for further frames such as heartbeats.
        /// </summary>
        void Serve(NetworkStream stream)
        {
            var header = Read(stream, 16);
            uint seq = U32(header, 4), cmd = U32(header, 8), length = U32(header, 12);
            var rest = Read(stream, (int)length);
            var payload = rest.Take(rest.Length - 8).ToArray();
            bool valid = U32(header, 0) == 0x55AA && U32(rest, rest.Length - 4) == 0xAA99 &&
                U32(rest, rest.Length - 8) == System.IO.Hashing.Crc32.HashToUInt32(header.Concat(payload).ToArray());
            // Only control frames (command 7) change status; a real device also answers other
            // commands, such as a status query (command 10) with its data points, where this stub
            // replies with an error text.
            string error = !valid ? "frame invalid" : cmd != Control ? "command not supported" : Apply(payload);
            var reply = new byte[4];
            reply[3] = (byte)(error == null ? 0 : 1);
            var frame = Frame(seq, cmd, reply.Concat(Encoding.UTF8.GetBytes(error ?? "")).ToArray());
            stream.Write(frame, 0, frame.Length);
        }

        string Apply(byte[] payload)
        {
            var data = payload.Skip(15).ToArray(); // "3.3" and 12 header bytes
            foreach (JObject device in _devices.OfType<JObject>().Where(d => d["dps"] != null))
            {
                JObject message;
                try
                {
                    using (var aes = Aes.Create())
                    {
                        aes.Mode = CipherMode.ECB;
                        aes.Key = Encoding.UTF8.GetBytes((string)device["local_key"]);
                        message = JObject.Parse(Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)));
                    }
                }
                catch (Exception) { continue; }
                if ((string)message["devId"] != (string)device["id"]) continue;
                foreach (var dp in (JObject)message["dps"])
                {
                    var code = (string)device["dps"][dp.Key];
                    if (code == null || !SetStatus(device, code, dp.Value)) return "dp " + dp.Key + " not supported";
                }
                return null;
            }
            return "data format error";
        }

        static byte[] Frame(uint seq, uint cmd, byte[] payload)
        {
            var head = new[] { 0x55AAu, seq, cmd, (uint)payload.Length + 8 }.SelectMany(Bytes).Concat(payload).ToArray();
            return head.Concat(Bytes(System.IO.Hashing.Crc32.HashToUInt32(head))).Concat(Bytes(0xAA99)).ToArray();
        }

        static byte[] Bytes(uint value)
        {
            return new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value };
        }

        static uint U32(byte[] data, int offset)
        {
            return (uint)(data[offset] << 24 | data[offset + 1] << 16 | data[offset + 2] << 8 | data[offset + 3]);
        }

        static byte[] Read(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
            {
                if ((n = stream.Read(buffer, read, count - read)) == 0) throw new EndOfStreamException();
            }
            return buffer;
        }
    }
}
