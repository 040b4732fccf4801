// Stand-in for the Z-Wave nodes behind the controller stand-in: a binary switch, a dimmer, a
// multilevel sensor, a door lock and an AV device (Simple AV Control). Each keeps its state in memory and answers a command class
// frame the way the public Z-Wave command class definitions describe (SET changes the state, GET
// is answered with a REPORT of it); a frame the node does not support gets no answer.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZWaveController
{
    public enum NodeKind { Controller, Switch, Dimmer, Sensor, Lock, Av }

    public class StandInNode
    {
        public const byte BASIC = 0x20, SWITCH_BINARY = 0x25, SWITCH_MULTILEVEL = 0x26, SWITCH_ALL = 0x27,
            SCENE_ACTIVATION = 0x2B, SCENE_ACTUATOR_CONF = 0x2C, SENSOR_MULTILEVEL = 0x31, DOOR_LOCK = 0x62,
            USER_CODE = 0x63, CONFIGURATION = 0x70, MANUFACTURER_SPECIFIC = 0x72, PROTECTION = 0x75,
            ASSOCIATION = 0x85, VERSION = 0x86, INDICATOR = 0x87, SIMPLE_AV_CONTROL = 0x94;

        public readonly byte Id;
        public readonly NodeKind Kind;
        public byte Level;              // switch 0/0xFF, dimmer 0..99, lock mode (0 unsecured, 0xFF secured)
        public byte LastOnLevel = 99;
        public short SensorValue = 215; // tenths of a degree Celsius
        public byte SwitchAllMode = 0xFF, Protection, Indicator;
        public readonly Dictionary<byte, byte[]> Parameters = new Dictionary<byte, byte[]>();
        public readonly Dictionary<byte, List<byte>> Associations = new Dictionary<byte, List<byte>>();
        public readonly Dictionary<byte, byte[]> Scenes = new Dictionary<byte, byte[]>();      // scene -> level, duration
        public readonly Dictionary<byte, byte[]> UserCodes = new Dictionary<byte, byte[]>();   // user id -> status, code
        public readonly ushort[] AvCommands = { 1, 2, 3, 39 }; // Mute, Volume Down, Volume Up, Power
        public ushort LastAvCommand;    // the last Simple AV SET: its first command and key attribute
        public byte LastAvKey;
        public byte[] ControllerInfo;   // for the controller: generic, specific and classes set by the host

        public StandInNode(byte id, NodeKind kind) { Id = id; Kind = kind; }

        public bool Listening => true;
        public byte Basic => Kind == NodeKind.Controller ? (byte)0x02 : (byte)0x04;

        public byte Generic
        {
            get
            {
                switch (Kind)
                {
                    case NodeKind.Switch: return 0x10;
                    case NodeKind.Dimmer: return 0x11;
                    case NodeKind.Sensor: return 0x21;
                    case NodeKind.Lock: return 0x40;
                    case NodeKind.Av: return 0x03;
                    default: return ControllerInfo != null ? ControllerInfo[0] : (byte)0x02;
                }
            }
        }

        public byte Specific => Kind == NodeKind.Lock ? (byte)0x03 : Kind == NodeKind.Controller && ControllerInfo != null ? ControllerInfo[1] : (byte)0x01;

        public byte[] Classes
        {
            get
            {
                switch (Kind)
                {
                    case NodeKind.Switch: return new byte[] { BASIC, SWITCH_BINARY, SWITCH_ALL, SCENE_ACTIVATION, SCENE_ACTUATOR_CONF, CONFIGURATION, MANUFACTURER_SPECIFIC, PROTECTION, ASSOCIATION, VERSION, INDICATOR };
                    case NodeKind.Dimmer: return new byte[] { BASIC, SWITCH_MULTILEVEL, SWITCH_ALL, SCENE_ACTIVATION, SCENE_ACTUATOR_CONF, CONFIGURATION, MANUFACTURER_SPECIFIC, PROTECTION, ASSOCIATION, VERSION, INDICATOR };
                    case NodeKind.Sensor: return new byte[] { BASIC, SENSOR_MULTILEVEL, CONFIGURATION, MANUFACTURER_SPECIFIC, ASSOCIATION, VERSION };
                    case NodeKind.Lock: return new byte[] { BASIC, DOOR_LOCK, USER_CODE, CONFIGURATION, MANUFACTURER_SPECIFIC, ASSOCIATION, VERSION };
                    case NodeKind.Av: return new byte[] { BASIC, SIMPLE_AV_CONTROL, MANUFACTURER_SPECIFIC, VERSION };
                    default: return ControllerInfo != null ? ControllerInfo.Skip(2).ToArray() : new byte[0];
                }
            }
        }

        /// <summary>Manufacturer id, product type and product id of a real model of the kind (the Manufacturer Specific report).</summary>
        public ushort[] Model
        {
            get
            {
                switch (Kind)
                {
                    case NodeKind.Switch: return new ushort[] { 0x0063, 0x494D, 0x3032 }; // Jasco 26931 in-wall motion switch
                    case NodeKind.Dimmer: return new ushort[] { 0x0063, 0x494D, 0x3034 }; // Jasco 26933 in-wall motion dimmer
                    case NodeKind.Sensor: return new ushort[] { 0x0086, 0x0002, 0x0064 }; // Aeotec MultiSensor 6
                    case NodeKind.Lock: return new ushort[] { 0x0090, 0x0001, 0x0001 };   // Kwikset 910 deadbolt
                    case NodeKind.Av: return new ushort[] { 0x5254, 0x0100, 0x8371 };     // Remotec ZXT-310 AV IR extender
                    default: return new ushort[] { 0, 0, 0 };
                }
            }
        }

        /// <summary>Node information frame as the protocol carries it: basic, generic, specific, command classes.</summary>
        public byte[] NodeInfo => new[] { Basic, Generic, Specific }.Concat(Classes).ToArray();

        /// <summary>Protocol info as ZW_GetNodeProtocolInfo gives it: capability, security, reserved, basic, generic, specific.</summary>
        public byte[] ProtocolInfo => new byte[] { 0xD3, (byte)(Kind == NodeKind.Controller ? 0x06 : 0x9C), 0x00, Basic, Generic, Specific };

        /// <summary>Handles one command class frame sent to this node; returns the frame it answers with, or null.</summary>
        public byte[] Handle(byte[] cmd)
        {
            if (cmd.Length < 2 || !Classes.Contains(cmd[0])) return null;
            byte cc = cmd[0], op = cmd[1];
            byte Arg(int i) => i < cmd.Length ? cmd[i] : (byte)0;
            switch (cc)
            {
                case BASIC:
                case SWITCH_BINARY:
                case SWITCH_MULTILEVEL:
                    if (op == 0x01) SetLevel(Arg(2));
                    else if (op == 0x02) return Report(cc);
                    else if (op == 0x05 && cc == SWITCH_MULTILEVEL) return Report(cc); // stop level change: level stays
                    return null;
                case SWITCH_ALL:
                    if (op == 0x01) SwitchAllMode = Arg(2);
                    else if (op == 0x02) return new byte[] { cc, 0x03, SwitchAllMode };
                    else if (op == 0x04 && (SwitchAllMode & 0x02) != 0) SetLevel(0xFF);
                    else if (op == 0x05 && (SwitchAllMode & 0x01) != 0) SetLevel(0x00);
                    return null;
                case SCENE_ACTUATOR_CONF:
                    if (op == 0x01) Scenes[Arg(2)] = new[] { (Arg(4) & 0x80) != 0 ? Arg(5) : Level, Arg(3) };
                    else if (op == 0x02)
                    {
                        var s = Scenes.TryGetValue(Arg(2), out var conf) ? conf : new byte[] { 0, 0 };
                        return new byte[] { cc, 0x03, Arg(2), s[0], s[1] };
                    }
                    return null;
                case SCENE_ACTIVATION:
                    if (op == 0x01 && Scenes.TryGetValue(Arg(2), out var scene)) SetLevel(scene[0]);
                    return null;
                case SENSOR_MULTILEVEL:
                    if (op == 0x04) return SensorReport();
                    if (op == 0x01) return new byte[] { cc, 0x02, 0x01 };
                    return null;
                case DOOR_LOCK:
                    if (op == 0x01) Level = Arg(2);
                    else if (op == 0x02) return new byte[] { cc, 0x03, Level, 0x00, 0x00, 0xFE, 0xFE };
                    return null;
                case USER_CODE:
                    if (op == 0x01)
                    {
                        if (Arg(3) == 0) UserCodes.Remove(Arg(2));
                        else UserCodes[Arg(2)] = cmd.Skip(3).ToArray();
                    }
                    else if (op == 0x02)
                    {
                        var code = UserCodes.TryGetValue(Arg(2), out var c) ? c : new byte[] { 0 };
                        return new byte[] { cc, 0x03, Arg(2) }.Concat(code).ToArray();
                    }
                    else if (op == 0x04) return new byte[] { cc, 0x05, 32 }; // users number report: 32 codes
                    else if (op == 0x04) return new byte[] { cc, 0x05, 30 };
                    return null;
                case CONFIGURATION:
                    if (op == 0x04 && cmd.Length >= 4)
                    {
                        int size = Arg(3) & 0x07;
                        if ((Arg(3) & 0x80) != 0) Parameters.Remove(Arg(2));
                        else Parameters[Arg(2)] = cmd.Skip(4).Take(size).ToArray();
                    }
                    else if (op == 0x05)
                    {
                        var value = Parameters.TryGetValue(Arg(2), out var v) ? v : new byte[] { 0 };
                        return new byte[] { cc, 0x06, Arg(2), (byte)value.Length }.Concat(value).ToArray();
                    }
                    return null;
                case MANUFACTURER_SPECIFIC:
                    if (op == 0x04) return new byte[] { cc, 0x05 }.Concat(Model.SelectMany(v => new[] { (byte)(v >> 8), (byte)v })).ToArray();
                    return null;
                case PROTECTION:
                    if (op == 0x01) Protection = Arg(2);
                    else if (op == 0x02) return new byte[] { cc, 0x03, Protection };
                    return null;
                case INDICATOR:
                    if (op == 0x01) Indicator = Arg(2);
                    else if (op == 0x02) return new byte[] { cc, 0x03, Indicator };
                    return null;
                case SIMPLE_AV_CONTROL:
                    if (op == 0x01) { LastAvKey = (byte)(Arg(3) & 0x07); LastAvCommand = (ushort)(Arg(6) << 8 | Arg(7)); }
                    else if (op == 0x02) return new byte[] { cc, 0x03, 1 }; // one supported report
                    else if (op == 0x04)
                    {
                        // bit b of mask byte k stands for command k*8+b+1
                        var mask = new byte[(AvCommands.Max() + 7) / 8];
                        foreach (var c in AvCommands) mask[(c - 1) / 8] |= (byte)(1 << ((c - 1) % 8));
                        return new byte[] { cc, 0x05, Arg(2) }.Concat(mask).ToArray();
                    }
                    return null;
                case ASSOCIATION:
                    return HandleAssociation(op, cmd);
                case VERSION:
                    if (op == 0x11) return new byte[] { cc, 0x12, 0x03, 0x04, 0x3D, 0x01, 0x00 };
                    if (op == 0x13) return new byte[] { cc, 0x14, Arg(2), (byte)(Classes.Contains(Arg(2)) ? 1 : 0) };
                    return null;
            }
            return null;
        }

        byte[] HandleAssociation(byte op, byte[] cmd)
        {
            const byte groups = 1, maxNodes = 5;
            byte group = cmd.Length > 2 ? cmd[2] : (byte)0;
            if (!Associations.TryGetValue(group, out var list)) Associations[group] = list = new List<byte>();
            switch (op)
            {
                case 0x01:
                    foreach (var n in cmd.Skip(3)) if (!list.Contains(n) && list.Count < maxNodes) list.Add(n);
                    return null;
                case 0x04:
                    if (cmd.Length <= 3) list.Clear();
                    foreach (var n in cmd.Skip(3)) list.Remove(n);
                    return null;
                case 0x02:
                    return new byte[] { ASSOCIATION, 0x03, group, maxNodes, 0x00 }.Concat(list).ToArray();
                case 0x05:
                    return new byte[] { ASSOCIATION, 0x06, groups };
            }
            return null;
        }

        /// <summary>Sets the level as a SET with this value would; 0xFF turns a dimmer on at its last level.</summary>
        public void SetLevel(byte value)
        {
            if (Kind == NodeKind.Dimmer)
            {
                if (value == 0xFF) value = LastOnLevel;
                else if (value > 99) value = 99;
                if (value > 0) LastOnLevel = value;
                Level = value;
            }
            else if (Kind == NodeKind.Switch) Level = value == 0 ? (byte)0 : (byte)0xFF;
            else if (Kind == NodeKind.Lock) Level = value == 0 ? (byte)0 : (byte)0xFF;
        }

        /// <summary>The REPORT of the given class (BASIC, SWITCH_BINARY, SWITCH_MULTILEVEL) with the present level.</summary>
        public byte[] Report(byte cc) => new byte[] { cc, 0x03, Level };

        /// <summary>A multilevel sensor report: air temperature, precision 1, Celsius, two bytes.</summary>
        public byte[] SensorReport() => new byte[] { SENSOR_MULTILEVEL, 0x05, 0x01, 0x22, (byte)(SensorValue >> 8), (byte)SensorValue };

        public string Describe()
        {
            switch (Kind)
            {
                case NodeKind.Sensor: return $"{Id} sensor {SensorValue / 10.0:0.0} C";
                case NodeKind.Controller: return $"{Id} controller";
                case NodeKind.Av: return $"{Id} av, last SET command {LastAvCommand} key {LastAvKey}";
                case NodeKind.Lock: return $"{Id} lock {(Level == 0 ? "unsecured" : "secured")}, {UserCodes.Count} user code(s)";
                default: return $"{Id} {Kind.ToString().ToLower()} level {Level}";
            }
        }
    }
}
