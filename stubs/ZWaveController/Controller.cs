// Stand-in for a Z-Wave controller reached over TCP (the 013 plug-in's Ethernet interface model):
// it listens on 127.0.0.1 and speaks the public Z-Wave Serial API framing (SOF, length, type,
// function, payload, checksum; ACK/NAK), answers the functions the plug-in sends from the node
// table it keeps in memory, and passes SendData on to its stand-in nodes (StandInNode), whose
// answers come back as application command frames. Add and remove node run the Serial API
// sequences, with the joining or leaving node given by a typed command (Command).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace ZWaveController
{
    public class Controller
    {
        const byte SOF = 0x01, ACK = 0x06, NAK = 0x15, REQUEST = 0x00, RESPONSE = 0x01;
        const byte GET_INIT_DATA = 0x02, APPL_NODE_INFORMATION = 0x03, APPLICATION_COMMAND_HANDLER = 0x04,
            GET_CONTROLLER_CAPABILITIES = 0x05, GET_CAPABILITIES = 0x07, SEND_NODE_INFORMATION = 0x12, SEND_DATA = 0x13,
            SEND_DATA_MULTI = 0x14, GET_VERSION = 0x15, RF_POWER_LEVEL_SET = 0x17, GET_RANDOM = 0x1C, MEMORY_GET_ID = 0x20,
            MEMORY_GET_BUFFER = 0x23, MEMORY_PUT_BUFFER = 0x24, NVM_BACKUP_RESTORE = 0x2E, GET_NODE_PROTOCOL_INFO = 0x41,
            SET_DEFAULT = 0x42, ASSIGN_RETURN_ROUTE = 0x46, DELETE_RETURN_ROUTE = 0x47, REQUEST_NODE_NEIGHBOR_UPDATE = 0x48,
            APPLICATION_CONTROLLER_UPDATE = 0x49, ADD_NODE = 0x4A, REMOVE_NODE = 0x4B, CONTROLLER_CHANGE = 0x4D,
            ASSIGN_SUC_RETURN_ROUTE = 0x51, REQUEST_NETWORK_UPDATE = 0x53, SET_SUC_NODE_ID = 0x54,
            DELETE_SUC_RETURN_ROUTE = 0x55, GET_SUC_NODE_ID = 0x56, IS_NODE_WITHIN_DIRECT_RANGE = 0x5D,
            REQUEST_NODE_INFO = 0x60, REMOVE_FAILED_NODE_ID = 0x61, IS_FAILED_NODE_ID = 0x62, GET_ROUTING_INFO = 0x80,
            STORE_NODEINFO = 0x83, RF_POWER_LEVEL_GET = 0xBA, GET_NEIGHBOR_COUNT = 0xBB, ARE_NODES_NEIGHBOURS = 0xBC,
            SEND_TEST_FRAME = 0xBE, SERIAL_API_SETUP = 0x0B, SEND_DATA_META = 0x18, STORE_HOMEID = 0x84, SEND_SUC_ID = 0x57,
            REPLACE_FAILED_NODE = 0x63, GET_LAST_WORKING_ROUTE = 0x92, SET_LAST_WORKING_ROUTE = 0x93;
        static readonly byte[] Supported = { GET_INIT_DATA, APPL_NODE_INFORMATION, GET_CONTROLLER_CAPABILITIES, GET_CAPABILITIES,
            SEND_NODE_INFORMATION, SEND_DATA, SEND_DATA_MULTI, GET_VERSION, RF_POWER_LEVEL_SET, GET_RANDOM, MEMORY_GET_ID,
            MEMORY_GET_BUFFER, MEMORY_PUT_BUFFER, NVM_BACKUP_RESTORE, GET_NODE_PROTOCOL_INFO, SET_DEFAULT, ASSIGN_RETURN_ROUTE,
            DELETE_RETURN_ROUTE, REQUEST_NODE_NEIGHBOR_UPDATE, ADD_NODE, REMOVE_NODE, CONTROLLER_CHANGE, ASSIGN_SUC_RETURN_ROUTE,
            REQUEST_NETWORK_UPDATE, SET_SUC_NODE_ID, DELETE_SUC_RETURN_ROUTE, GET_SUC_NODE_ID, IS_NODE_WITHIN_DIRECT_RANGE,
            REQUEST_NODE_INFO, REMOVE_FAILED_NODE_ID, IS_FAILED_NODE_ID, GET_ROUTING_INFO, STORE_NODEINFO, RF_POWER_LEVEL_GET,
            GET_NEIGHBOR_COUNT, ARE_NODES_NEIGHBOURS, SEND_TEST_FRAME, SERIAL_API_SETUP, SEND_DATA_META, STORE_HOMEID, SEND_SUC_ID,
            REPLACE_FAILED_NODE, GET_LAST_WORKING_ROUTE, SET_LAST_WORKING_ROUTE };

        readonly TcpListener listener;
        readonly object sync = new object();
        readonly Random random = new Random();
        readonly SortedDictionary<byte, StandInNode> nodes = new SortedDictionary<byte, StandInNode>();
        readonly byte[] nvm = new byte[16384];
        readonly Dictionary<byte, byte[]> routes = new Dictionary<byte, byte[]>(); // node -> 4 repeaters and speed
        NetworkStream client;
        uint homeId;
        byte ownNode = 1, sucNode, powerLevel, lastAssigned, region;
        byte addCallback, removeCallback, addedNode;
        bool adding, removing;

        /// <summary>Every frame received and sent, as hex, with "<" for frames from the host; a test reads it.</summary>
        public readonly List<string> Log = new List<string>();

        public Controller(int port, uint homeId = 0xC0DE0001)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            this.homeId = homeId;
            AddDefaultNodes();
        }

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;
        public uint HomeId { get { lock (sync) return homeId; } }

        void AddDefaultNodes()
        {
            nodes.Clear();
            nodes[ownNode] = new StandInNode(ownNode, NodeKind.Controller);
            nodes[2] = new StandInNode(2, NodeKind.Switch);
            nodes[3] = new StandInNode(3, NodeKind.Dimmer);
            nodes[4] = new StandInNode(4, NodeKind.Sensor);
            nodes[5] = new StandInNode(5, NodeKind.Lock);
            lastAssigned = 5;
        }

        public StandInNode Node(byte id) { lock (sync) return nodes.TryGetValue(id, out var n) ? n : null; }

        public void Start()
        {
            listener.Start();
            new Thread(Accept) { IsBackground = true, Name = "ZWaveController accept" }.Start();
        }

        public void Stop()
        {
            listener.Stop();
            lock (sync) client?.Close();
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    var tcp = listener.AcceptTcpClient();
                    tcp.NoDelay = true;
                    var stream = tcp.GetStream();
                    lock (sync) { client?.Close(); client = stream; }
                    new Thread(() => Read(stream)) { IsBackground = true, Name = "ZWaveController read" }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        void Read(NetworkStream stream)
        {
            var frame = new List<byte>();
            int remaining = -1;
            try
            {
                int b;
                while ((b = stream.ReadByte()) >= 0)
                {
                    if (remaining < 0)
                    {
                        if (b == SOF) { frame.Clear(); remaining = 0; }
                        continue; // ACK, NAK and CAN from the host end nothing here
                    }
                    frame.Add((byte)b);
                    if (frame.Count == 1) { remaining = b; continue; }
                    if (--remaining > 0) continue;
                    remaining = -1;
                    var data = frame.ToArray();
                    if (Checksum(data, data.Length - 1) != data[data.Length - 1]) { Write(stream, new[] { NAK }); continue; }
                    Write(stream, new[] { ACK });
                    lock (sync) Log.Add("< " + Hex(data));
                    if (data.Length >= 4 && data[1] == REQUEST) Handle(stream, data[2], data.Skip(3).Take(data.Length - 4).ToArray());
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
        }

        static byte Checksum(byte[] data, int count)
        {
            byte cs = 0xFF;
            for (int i = 0; i < count; i++) cs ^= data[i];
            return cs;
        }

        static string Hex(IEnumerable<byte> data) => string.Join(" ", data.Select(x => x.ToString("X2")));

        void Write(NetworkStream stream, byte[] bytes)
        {
            lock (stream) stream.Write(bytes, 0, bytes.Length);
        }

        /// <summary>Sends one frame (SOF, length, type, function, payload, checksum) to the connected host.</summary>
        void Send(NetworkStream stream, byte type, byte func, params byte[] payload)
        {
            var body = new List<byte> { (byte)(payload.Length + 3), type, func };
            body.AddRange(payload);
            var arr = body.ToArray();
            var frame = new[] { SOF }.Concat(arr).Concat(new[] { Checksum(arr, arr.Length) }).ToArray();
            lock (sync) Log.Add("> " + Hex(arr));
            // Each frame is written once and no ACK from the host is awaited. Under the Serial API
            // a real controller waits for the host's ACK and sends the frame again when none
            // comes.
            try { Write(stream, frame); } catch (IOException) { } catch (ObjectDisposedException) { }
        }

        void Callback(NetworkStream stream, byte func, byte callbackId, params byte[] payload)
        {
            if (callbackId == 0) return;
            Thread.Sleep(20);
            Send(stream, REQUEST, func, new[] { callbackId }.Concat(payload).ToArray());
        }

        byte[] NodeMask(Func<StandInNode, bool> which)
        {
            var mask = new byte[29];
            foreach (var n in nodes.Values.Where(which)) mask[(n.Id - 1) / 8] |= (byte)(1 << ((n.Id - 1) % 8));
            return mask;
        }

        void Handle(NetworkStream s, byte func, byte[] p)
        {
            byte Arg(int i) => i < p.Length ? p[i] : (byte)0;
            byte last = p.Length > 0 ? p[p.Length - 1] : (byte)0;
            lock (sync)
            {
                switch (func)
                {
                    case GET_VERSION:
                        // The version string and library type are fixed here. A real controller
                        // reports those of its own firmware.
                        Send(s, RESPONSE, func, Encoding.ASCII.GetBytes("Z-Wave 4.54\0").Concat(new byte[] { 0x01 }).ToArray());
                        break;
                    case MEMORY_GET_ID:
                        Send(s, RESPONSE, func, (byte)(homeId >> 24), (byte)(homeId >> 16), (byte)(homeId >> 8), (byte)homeId, ownNode);
                        break;
                    case GET_CONTROLLER_CAPABILITIES:
                        Send(s, RESPONSE, func, (byte)(0x08 | (sucNode == ownNode ? 0x14 : sucNode != 0 ? 0x04 : 0) | (nodes.Count == 1 ? 0x20 : 0)));
                        break;
                    case GET_INIT_DATA:
                        Send(s, RESPONSE, func, new byte[] { 0x05, (byte)(sucNode == ownNode ? 0x08 : 0), 29 }
                            .Concat(NodeMask(n => true)).Concat(new byte[] { 0x05, 0x00 }).ToArray());
                        break;
                    case GET_CAPABILITIES:
                        var mask = new byte[32];
                        foreach (var f in Supported) mask[(f - 1) / 8] |= (byte)(1 << ((f - 1) % 8));
                        Send(s, RESPONSE, func, new byte[] { 0x05, 0x03, 0x00, 0x00, 0x00, 0x01, 0x00, 0x01 }.Concat(mask).ToArray());
                        break;
                    case APPL_NODE_INFORMATION:
                        // listening flag, generic, specific, class count, classes
                        nodes[ownNode].ControllerInfo = new[] { Arg(1), Arg(2) }.Concat(p.Skip(4).Take(Arg(3))).ToArray();
                        break; // no response: the host marks it done once sent
                    case STORE_HOMEID:
                        homeId = (uint)(Arg(0) << 24 | Arg(1) << 16 | Arg(2) << 8 | Arg(3));
                        var own = nodes[ownNode];
                        nodes.Remove(ownNode);
                        ownNode = Arg(4);
                        nodes[ownNode] = new StandInNode(ownNode, NodeKind.Controller) { ControllerInfo = own.ControllerInfo };
                        break;
                    case SERIAL_API_SETUP:
                        if (Arg(0) == 0x40) region = Arg(1);
                        Send(s, RESPONSE, func, Arg(0), Arg(0) == 0x40 ? (byte)0x01 : region);
                        break;
                    case GET_LAST_WORKING_ROUTE:
                        var route = routes.TryGetValue(Arg(0), out var r) ? r : new byte[] { 0, 0, 0, 0, 0x03 };
                        Send(s, RESPONSE, func, new[] { Arg(0) }.Concat(route).Concat(new[] { (byte)(nodes.ContainsKey(Arg(0)) ? 1 : 0) }).ToArray());
                        break;
                    case SET_LAST_WORKING_ROUTE:
                        routes[Arg(0)] = p.Skip(1).Take(5).ToArray();
                        Send(s, RESPONSE, func, 0x01);
                        break;
                    case GET_SUC_NODE_ID:
                        Send(s, RESPONSE, func, sucNode);
                        break;
                    case SET_SUC_NODE_ID:
                        bool known = nodes.ContainsKey(Arg(0));
                        Send(s, RESPONSE, func, (byte)(known ? 1 : 0));
                        if (!known) break;
                        sucNode = Arg(1) != 0 ? Arg(0) : sucNode == Arg(0) ? (byte)0 : sucNode;
                        Callback(s, func, Arg(4), 0x05);
                        break;
                    case RF_POWER_LEVEL_GET:
                        Send(s, RESPONSE, func, powerLevel);
                        break;
                    case RF_POWER_LEVEL_SET:
                        // The power level is only stored and echoed back, and nothing here
                        // transmits. On a real controller this setting changes the radio's
                        // transmit power.
                        powerLevel = Arg(0);
                        Send(s, RESPONSE, func, powerLevel);
                        break;
                    case GET_NODE_PROTOCOL_INFO:
                        Send(s, RESPONSE, func, nodes.TryGetValue(Arg(0), out var pn) ? pn.ProtocolInfo : new byte[6]);
                        break;
                    case REQUEST_NODE_INFO:
                        Send(s, RESPONSE, func, 0x01);
                        Thread.Sleep(20);
                        if (nodes.TryGetValue(Arg(0), out var inf))
                            Send(s, REQUEST, APPLICATION_CONTROLLER_UPDATE, new byte[] { 0x84, inf.Id, (byte)inf.NodeInfo.Length }.Concat(inf.NodeInfo).ToArray());
                        else Send(s, REQUEST, APPLICATION_CONTROLLER_UPDATE, 0x81, 0x00, 0x00);
                        break;
                    case SEND_DATA:
                    case SEND_DATA_META:
                        Send(s, RESPONSE, func, 0x01);
                        SendData(s, func, new[] { Arg(0) }, p.Skip(2).Take(Arg(1)).ToArray(), last);
                        break;
                    case SEND_DATA_MULTI:
                        Send(s, RESPONSE, func, 0x01);
                        int count = Arg(0);
                        SendData(s, func, p.Skip(1).Take(count).ToArray(), p.Skip(count + 2).Take(Arg(count + 1)).ToArray(), last);
                        break;
                    case IS_FAILED_NODE_ID:
                        // Every node reads as not failed here, whatever its id. A real controller
                        // answers from its own list of failed nodes.
                        Send(s, RESPONSE, func, 0x00);
                        break;
                    // There is no radio here, so any node in the table counts as within direct
                    // range, and any two nodes in the table count as neighbours. A real controller
                    // answers from its routing table.
                    case IS_NODE_WITHIN_DIRECT_RANGE:
                    case ARE_NODES_NEIGHBOURS:
                        Send(s, RESPONSE, func, (byte)(nodes.ContainsKey(Arg(0)) && (func == IS_NODE_WITHIN_DIRECT_RANGE || nodes.ContainsKey(Arg(1))) ? 1 : 0));
                        break;
                    case GET_NEIGHBOR_COUNT:
                        Send(s, RESPONSE, func, (byte)(nodes.ContainsKey(Arg(0)) ? nodes.Count - 1 : 0xFE));
                        break;
                    case GET_ROUTING_INFO:
                        Send(s, RESPONSE, func, NodeMask(n => n.Id != Arg(0) && n.Listening && nodes.ContainsKey(Arg(0))));
                        break;
                    // No return route is worked out or stored here and no frame is sent on air.
                    // The callback gives status 0 for a node in the table (and always for
                    // SEND_NODE_INFORMATION) and 1 for any other node.
                    case ASSIGN_RETURN_ROUTE:
                    case DELETE_RETURN_ROUTE:
                    case ASSIGN_SUC_RETURN_ROUTE:
                    case DELETE_SUC_RETURN_ROUTE:
                    case SEND_NODE_INFORMATION:
                    case SEND_SUC_ID:
                    case SEND_TEST_FRAME:
                        Send(s, RESPONSE, func, 0x01);
                        Callback(s, func, last, (byte)(nodes.ContainsKey(Arg(0)) || func == SEND_NODE_INFORMATION ? 0 : 1));
                        break;
                    case REQUEST_NODE_NEIGHBOR_UPDATE:
                        Callback(s, func, last, 0x21);
                        Callback(s, func, last, (byte)(nodes.ContainsKey(Arg(0)) ? 0x22 : 0x23));
                        break;
                    case REQUEST_NETWORK_UPDATE:
                        Send(s, RESPONSE, func, 0x01);
                        Callback(s, func, last, 0x00);
                        break;
                    case REMOVE_FAILED_NODE_ID:
                    case REPLACE_FAILED_NODE:
                        // a node that answers is not failed, so it stays (ZW_NODE_OK)
                        bool present = nodes.ContainsKey(Arg(0)) && Arg(0) != ownNode;
                        Send(s, RESPONSE, func, (byte)(present ? 0x00 : 0x08));
                        if (present) Callback(s, func, last, 0x00);
                        break;
                    case GET_RANDOM:
                        var rnd = new byte[Math.Min((int)Arg(0), 32)];
                        random.NextBytes(rnd);
                        Send(s, RESPONSE, func, new byte[] { 0x01, (byte)rnd.Length }.Concat(rnd).ToArray());
                        break;
                    case SET_DEFAULT:
                        homeId = (uint)random.Next(1, int.MaxValue) | 0xC0000000;
                        sucNode = 0;
                        nodes.Clear();
                        nodes[ownNode] = new StandInNode(ownNode, NodeKind.Controller);
                        lastAssigned = ownNode;
                        Callback(s, func, Arg(0));
                        break;
                    case STORE_NODEINFO:
                        nodes[Arg(0)] = new StandInNode(Arg(0), KindOf(Arg(5)));
                        Send(s, RESPONSE, func, 0x01);
                        Callback(s, func, last);
                        break;
                    case MEMORY_GET_BUFFER:
                        int offset = Arg(0) << 8 | Arg(1);
                        Send(s, RESPONSE, func, nvm.Skip(offset).Take(Arg(2)).ToArray());
                        break;
                    case MEMORY_PUT_BUFFER:
                        int at = Arg(0) << 8 | Arg(1);
                        // This memory is an array in the process, so whatever is written is lost
                        // when the program ends. A real controller writes to non-volatile memory,
                        // which keeps it.
                        if (at < nvm.Length) Array.Copy(p, 4, nvm, at, Math.Max(0, Math.Min(Math.Min(Arg(2) << 8 | Arg(3), p.Length - 5), nvm.Length - at)));
                        Send(s, RESPONSE, func, 0x01);
                        Callback(s, func, last);
                        break;
                    case NVM_BACKUP_RESTORE:
                        NvmBackupRestore(s, p);
                        break;
                    case ADD_NODE:
                    case CONTROLLER_CHANGE:
                        if ((Arg(0) & 0x0F) == 0x05)
                        {
                            // add and remove share one network-management state: either stop ends both
                            bool wasAdding = adding;
                            adding = removing = false;
                            if (wasAdding || addedNode != 0) Callback(s, func, Arg(1), 0x06, addedNode, 0x00);
                            addedNode = 0;
                        }
                        else
                        {
                            adding = true;
                            addedNode = 0;
                            addCallback = Arg(1);
                            Callback(s, func, addCallback, 0x01, 0x00, 0x00);
                        }
                        break;
                    case REMOVE_NODE:
                        removing = (Arg(0) & 0x0F) != 0x05;
                        adding = false;
                        removeCallback = Arg(1);
                        Callback(s, func, removeCallback, (byte)(removing ? 0x01 : 0x06), 0x00, 0x00);
                        break;
                }
            }
        }

        static NodeKind KindOf(byte generic) =>
            generic == 0x10 ? NodeKind.Switch : generic == 0x11 ? NodeKind.Dimmer : generic == 0x21 ? NodeKind.Sensor :
            generic == 0x40 ? NodeKind.Lock : generic == 0x03 ? NodeKind.Av : NodeKind.Controller;

        void SendData(NetworkStream s, byte func, byte[] targets, byte[] cmd, byte callbackId)
        {
            bool broadcast = targets.Length == 1 && targets[0] == 0xFF;
            var reached = broadcast ? nodes.Values.Where(n => n.Id != ownNode).ToList()
                : targets.Where(t => t != ownNode && nodes.ContainsKey(t)).Select(t => nodes[t]).ToList();
            var answers = reached.Select(n => new { n.Id, Answer = n.Handle(cmd) }).ToList();
            // Success is reported as soon as any target is in the table, with no transmission and
            // no acknowledgement from the node behind it. For several targets one status stands
            // for all of them.
            Callback(s, func, callbackId, (byte)(reached.Count > 0 ? 0x00 : 0x01));
            if (targets.Length > 1 || broadcast) return;
            foreach (var a in answers.Where(a => a.Answer != null)) Report(s, a.Id, a.Answer);
        }

        /// <summary>A node sends a command class frame to the controller (an application command handler frame).</summary>
        void Report(NetworkStream s, byte node, byte[] cmd)
        {
            Thread.Sleep(20);
            Send(s, REQUEST, APPLICATION_COMMAND_HANDLER, new byte[] { 0x00, node, (byte)cmd.Length }.Concat(cmd).ToArray());
        }

        void NvmBackupRestore(NetworkStream s, byte[] p)
        {
            byte op = p.Length > 0 ? p[0] : (byte)0xFF;
            if (op == 0x00 || op == 0x03) // open, close: status and the memory size
            {
                Send(s, RESPONSE, NVM_BACKUP_RESTORE, 0x00, 0x02, 0x00, 0x00, (byte)(nvm.Length >> 8), (byte)nvm.Length);
                return;
            }
            int length = p.Length > 1 ? p[1] : 0, offset = p.Length > 3 ? p[2] << 8 | p[3] : 0;
            if (op == 0x02 && offset < nvm.Length) Array.Copy(p, 4, nvm, offset, Math.Min(length, Math.Min(p.Length - 4, nvm.Length - offset)));
            var data = op == 0x01 ? nvm.Skip(offset).Take(length).ToArray() : new byte[0];
            byte status = offset + length >= nvm.Length ? (byte)0xFF : (byte)0x00;
            Send(s, RESPONSE, NVM_BACKUP_RESTORE, new byte[] { status, (byte)data.Length, (byte)(offset >> 8), (byte)offset }.Concat(data).ToArray());
        }

        /// <summary>
        /// A typed command (the exe's stdin, or a test): nodes; include switch|dimmer|sensor|lock|av (a node
        /// joins while add mode is on); exclude N (node N leaves while remove mode is on); level N V (a
        /// local change at node N, which reports it); sensor N TENTHS (a new reading, reported); scene N S
        /// (node N sends a scene activation); report N (node N sends its state unasked). Returns what
        /// happened, as the exe prints it.
        /// </summary>
        public string Command(string line)
        {
            var w = (line ?? "").Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (w.Length == 0) return "";
            NetworkStream s;
            lock (sync) s = client;
            byte N(int i) => byte.Parse(w[i]);
            var word = w[0].ToLower();
            try
            {
                switch (word)
                {
                    case "nodes":
                        lock (sync) return $"home id {homeId:X8}, controller node {ownNode}, SUC node {sucNode}\n" + string.Join("\n", nodes.Values.Select(n => n.Describe()));
                    case "include":
                        return Include((NodeKind)Enum.Parse(typeof(NodeKind), w[1], true));
                    case "exclude":
                        return Exclude(N(1));
                    case "level":
                    case "sensor":
                    case "scene":
                    case "report":
                        var node = Node(N(1));
                        if (node == null || node.Kind == NodeKind.Controller) return "no such node: " + w[1];
                        if (s == null) return "no host connected";
                        byte[] cmd;
                        lock (sync)
                        {
                            if (word == "level") node.SetLevel(N(2));
                            if (word == "sensor") node.SensorValue = short.Parse(w[2]);
                            cmd = word == "scene" ? new byte[] { StandInNode.SCENE_ACTIVATION, 0x01, N(2), 0xFF }
                                : node.Kind == NodeKind.Sensor ? node.SensorReport()
                                : node.Kind == NodeKind.Lock ? node.Handle(new byte[] { StandInNode.DOOR_LOCK, 0x02 })
                                : node.Report(node.Kind == NodeKind.Dimmer ? StandInNode.SWITCH_MULTILEVEL : StandInNode.SWITCH_BINARY);
                            Report(s, node.Id, cmd);
                        }
                        return $"node {node.Id} sent {Hex(cmd)}";
                }
            }
            catch (Exception ex) when (ex is FormatException || ex is IndexOutOfRangeException || ex is ArgumentException || ex is OverflowException)
            {
                return "bad command: " + line;
            }
            return "commands: nodes | include switch|dimmer|sensor|lock|av | exclude N | level N V | sensor N TENTHS | scene N S | report N";
        }

        string Include(NodeKind kind)
        {
            lock (sync)
            {
                if (!adding || client == null) return "the controller is not in add mode";
                byte id = (byte)Enumerable.Range(lastAssigned + 1, 232 - lastAssigned).Concat(Enumerable.Range(2, 231)).First(i => !nodes.ContainsKey((byte)i));
                var node = new StandInNode(id, kind);
                Callback(client, ADD_NODE, addCallback, 0x02, 0x00, 0x00);
                Callback(client, ADD_NODE, addCallback, new byte[] { 0x03, id, (byte)node.NodeInfo.Length }.Concat(node.NodeInfo).ToArray());
                nodes[id] = node;
                lastAssigned = id;
                addedNode = id;
                adding = false;
                Callback(client, ADD_NODE, addCallback, 0x05, id, 0x00);
                return $"node {id} ({kind.ToString().ToLower()}) joined the network";
            }
        }

        string Exclude(byte id)
        {
            lock (sync)
            {
                if (!removing || client == null) return "the controller is not in remove mode";
                if (!nodes.TryGetValue(id, out var node) || id == ownNode) return "no such node: " + id;
                Callback(client, REMOVE_NODE, removeCallback, 0x02, 0x00, 0x00);
                Callback(client, REMOVE_NODE, removeCallback, new byte[] { 0x03, id, (byte)node.NodeInfo.Length }.Concat(node.NodeInfo).ToArray());
                nodes.Remove(id);
                removing = false;
                Callback(client, REMOVE_NODE, removeCallback, 0x06, id, 0x00);
                return $"node {id} left the network";
            }
        }
    }
}
