/*
 * Sends a single data-point write to a Tuya device over the LAN and checks the device's reply.
 * ControlDevice finds the data point number for the status code in the controller's category data.
 * It then builds and encrypts the JSON command, wraps it in a frame, and exchanges it over one TCP
 * connection. The static helpers write and read big-endian 32-bit fields and read exact byte
 * counts. Any failure after the lookup reaches the caller as a TuyaLocalControlException, and the
 * sequence number grows by one per frame this instance sends.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using TuyaApi;

namespace HSPI_Tuya
{
    /// <summary>
    /// Controls a Tuya device on the LAN with protocol 3.3: one control frame (0x000055AA, sequence,
    /// command 7, length, payload, CRC32, 0x0000AA99) to TCP port 6668 of the device, the payload
    /// being "3.3", 12 zero bytes and the JSON command encrypted with AES-128-ECB and the device's
    /// local key. The data point numbers come from the category data. Enabled once IP is set.
    /// </summary>
    class LocalControl
    {
        private const int Port = 6668;
        private const uint ControlCommand = 7;
        private const int TimeoutMs = 5000;

        private readonly Device _device;
        private uint _sequence;

        public LocalControl(Device device)
        {
            _device = device;
        }

        public string IP { get; set; }

        public bool Enabled => !string.IsNullOrEmpty(IP);

        public bool ControlDevice(DeviceStatus status)
        {
            DeviceCategoryFunctions category = null;
            // If Items is null or the category is missing, category stays null and the check below
            // throws; a DpId of 0 also counts as unknown.
            Controller.GetInstance().Categories.Items?.TryGetValue(_device.GetRealCategory(), out category);
            var function = category?.GetFunction(status.Code);
            if (function == null || function.DpId == 0)
            {
                throw new TuyaLocalControlException("No data point known for " + status.Code + " of device " + _device.Name);
            }

            try
            {
                // dps maps the data point number, as a string, to the value to set.
                var message = JsonConvert.SerializeObject(new
                {
                    devId = _device.DeviceId,
                    uid = _device.DeviceId,
                    t = (TuyaClient.GetTimestamp() / 1000).ToString(),
                    dps = new Dictionary<string, object> { { function.DpId.ToString(), status.Value } }
                });
                byte[] encrypted;
                using (var aes = Aes.Create())
                {
                    aes.Mode = CipherMode.ECB;
                    // The local key's UTF-8 bytes are the AES key, so they must be 16, 24 or 32
                    // bytes long; any other length throws, and the catch below wraps it. PKCS7
                    // padding is the default, so 70 bytes of JSON become 80.
                    aes.Key = Encoding.UTF8.GetBytes(_device.LocalKey);
                    var plain = Encoding.UTF8.GetBytes(message);
                    encrypted = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
                }
                // With 80 encrypted bytes, the payload is 3 + 12 + 80 = 95 bytes.
                var payload = Encoding.ASCII.GetBytes("3.3").Concat(new byte[12]).Concat(encrypted).ToArray();

                using (var client = new TcpClient())
                {
                    // Waits at most 5 seconds for the connection. A connect that fails throws from
                    // Wait and is wrapped like the timeout.
                    if (!client.ConnectAsync(IP, Port).Wait(TimeoutMs))
                    {
                        throw new TimeoutException("no connection to " + IP);
                    }
                    var stream = client.GetStream();
                    // A read that gets nothing for 5 seconds throws an IOException, which is also
                    // wrapped.
                    stream.ReadTimeout = TimeoutMs;
                    var frame = Frame(++_sequence, ControlCommand, payload);
                    stream.Write(frame, 0, frame.Length);

                    // The reply header is 16 bytes, and its last field is the length of the rest.
                    // The whole rest is read before the prefix and command are checked.
                    var header = Read(stream, 16);
                    var reply = Read(stream, (int)U32(header, 12));
                    if (U32(header, 0) != 0x55AA || U32(header, 8) != ControlCommand)
                    {
                        throw new TuyaLocalControlException("Unexpected reply from device " + _device.Name);
                    }
                    // The rest starts with a return code, where 0 means accepted. Otherwise the
                    // text between the return code and the trailing CRC and suffix (4 + 8 bytes)
                    // goes into the message.
                    if (U32(reply, 0) != 0)
                    {
                        throw new TuyaLocalControlException("Device " + _device.Name + " refused " + status.Code + ": " +
                            Encoding.UTF8.GetString(reply, 4, reply.Length - 12));
                    }
                }
            }
            catch (Exception ex) when (!(ex is TuyaLocalControlException))
            {
                throw new TuyaLocalControlException("Local control of device " + _device.Name + " failed: " + ex.Message);
            }
            return true;
        }

        private static byte[] Frame(uint sequence, uint command, byte[] payload)
        {
            // The length field counts the payload plus the 4-byte CRC and 4-byte suffix, so 95
            // bytes give 103. The CRC32 covers the 16-byte header and the payload, and the whole
            // frame is 16 + 95 + 8 = 119 bytes.
            var head = new[] { 0x55AAu, sequence, command, (uint)payload.Length + 8 }.SelectMany(Bytes).Concat(payload).ToArray();
            return head.Concat(Bytes(System.IO.Hashing.Crc32.HashToUInt32(head))).Concat(Bytes(0xAA99)).ToArray();
        }

        /// <summary>
        /// Most significant byte first, so 0x55AA gives 00 00 55 AA.
        /// </summary>
        private static byte[] Bytes(uint value)
        {
            return new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value };
        }

        /// <summary>
        /// The reverse of Bytes: reads four bytes from the offset, most significant first.
        /// </summary>
        private static uint U32(byte[] data, int offset)
        {
            return (uint)(data[offset] << 24 | data[offset + 1] << 16 | data[offset + 2] << 8 | data[offset + 3]);
        }

        /// <summary>
        /// Stream.Read may return fewer bytes than asked, so this loops until count bytes are in; a
        /// 0 from Read means the device closed the connection.
        /// </summary>
        private static byte[] Read(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
            {
                if ((n = stream.Read(buffer, read, count - read)) == 0)
                {
                    throw new EndOfStreamException("connection closed by the device");
                }
            }
            return buffer;
        }
    }
}
