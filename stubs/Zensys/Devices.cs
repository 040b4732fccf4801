// Stand-in for the Z-Wave library's device class names: generic and basic device class ids of
// the public Z-Wave specification, under the names the 013 plug-in uses.
using System;
using System.Collections.Generic;
using System.Linq;
namespace Zensys.ZWave
{
    /// <summary>Basic device classes of the node information.</summary>
    public static class BasicDevices
    {
        public enum Types : byte
        {
            BASIC_TYPE_CONTROLLER = 0x01,
            BASIC_TYPE_STATIC_CONTROLLER = 0x02,
            BASIC_TYPE_SLAVE = 0x03,
            BASIC_TYPE_ROUTING_SLAVE = 0x04,
            RoutingSlave = 0x04
        }
    }

    /// <summary>Generic device classes and, for some, their specific device classes.</summary>
    public static class GenericDevices
    {
    public enum Types : byte
    {
        Not_Used = 0x00,
        GENERIC_TYPE_GENERIC_CONTROLLER = 0x01,
        GENERIC_CONTROLLER = 0x01,
        Generic_Controller = 0x01,
        Controller_Portable = 0x01,
        Remote_Controller = 0x01,
        GENERIC_TYPE_STATIC_CONTROLLER = 0x02,
        STATIC_CONTROLLER = 0x02,
        Controller_Static = 0x02,
        Audio_Video = 0x03,
        Display = 0x04,
        Network_Extender = 0x05,
        Appliance = 0x06,
        Format_Sensor_Notification = 0x07,
        GENERIC_TYPE_THERMOSTAT = 0x08,
        Thermostat = 0x08,
        Window_Covering = 0x09,
        Repeater_Slave = 0x0F,
        GenericBinarySwitch = 0x10,
        Switch_Binary = 0x10,
        Switch_MultiLevel = 0x11,
        GENERIC_TYPE_SWITCH_REMOTE = 0x12,
        Switch_Remote = 0x12,
        SwitchRemote = 0x12,
        Switch_Toggle = 0x13,
        Zip_Node = 0x15,
        Ventilation = 0x16,
        Security_Panel = 0x17,
        Binary_Sensor = 0x20,
        Multilevel_Sensor = 0x21,
        Format_Pulse_Meter = 0x30,
        Meter = 0x31,
        Entry_Control = 0x40,
        Name_Semi_Interoperable = 0x50,
        Alarm_Sensor = 0xA1,
        Non_Interoperable = 0xFF
    }

        public enum SpecificDeviceTypes : byte
        {
            Multilevel_Remote_Controll = 0x02
        }

        public class SpecificDevice
        {
            public byte Key;
            public string Name;
            public SpecificDevice(byte key, string name) { Key = key; Name = name; }
        }

        public class GenericDevice
        {
            public byte Key;
            public string Name;
            public List<SpecificDevice> SpecificDevices = new List<SpecificDevice>();
            public GenericDevice(byte key, string name, params string[] specifics)
            {
                Key = key; Name = name;
                for (var i = 0; i < specifics.Length; i++)
                    if (specifics[i] != null) SpecificDevices.Add(new SpecificDevice((byte)(i + 1), specifics[i]));
            }
            public SpecificDevice FindSpecificByName(SpecificDeviceTypes type) => FindSpecificByName(type.ToString());
            public SpecificDevice FindSpecificByName(string name)
                => SpecificDevices.FirstOrDefault(s => string.Equals(s.Name, "SPECIFIC_TYPE_" + name, StringComparison.OrdinalIgnoreCase) || string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The table holds fewer generic classes than the Types enum above, so FindByKey gives null
        /// for keys such as Window_Covering (0x09) or Meter (0x31), although the Z-Wave device
        /// class list defines specific types for both.
        /// </summary>
        static readonly GenericDevice[] Known =
        {
            new GenericDevice(0x01, "GENERIC_TYPE_GENERIC_CONTROLLER", "SPECIFIC_TYPE_PORTABLE_REMOTE_CONTROLLER", "SPECIFIC_TYPE_PORTABLE_SCENE_CONTROLLER",
                "SPECIFIC_TYPE_PORTABLE_INSTALLER_TOOL", "SPECIFIC_TYPE_REMOTE_CONTROL_AV", null, "SPECIFIC_TYPE_REMOTE_CONTROL_SIMPLE"),
            new GenericDevice(0x02, "GENERIC_TYPE_STATIC_CONTROLLER", "SPECIFIC_TYPE_PC_CONTROLLER", "SPECIFIC_TYPE_SCENE_CONTROLLER",
                "SPECIFIC_TYPE_STATIC_INSTALLER_TOOL", "SPECIFIC_TYPE_SET_TOP_BOX", "SPECIFIC_TYPE_SUB_SYSTEM_CONTROLLER", "SPECIFIC_TYPE_TV", "SPECIFIC_TYPE_GATEWAY"),
            new GenericDevice(0x08, "GENERIC_TYPE_THERMOSTAT", "SPECIFIC_TYPE_THERMOSTAT_HEATING", "SPECIFIC_TYPE_THERMOSTAT_GENERAL",
                "SPECIFIC_TYPE_SETBACK_SCHEDULE_THERMOSTAT", "SPECIFIC_TYPE_SETPOINT_THERMOSTAT", "SPECIFIC_TYPE_SETBACK_THERMOSTAT", "SPECIFIC_TYPE_THERMOSTAT_GENERAL_V2"),
            new GenericDevice(0x10, "GENERIC_TYPE_SWITCH_BINARY", "SPECIFIC_TYPE_POWER_SWITCH_BINARY", null, "SPECIFIC_TYPE_SCENE_SWITCH_BINARY",
                "SPECIFIC_TYPE_POWER_STRIP", "SPECIFIC_TYPE_SIREN", "SPECIFIC_TYPE_VALVE_OPEN_CLOSE", "SPECIFIC_TYPE_IRRIGATION_CONTROL"),
            new GenericDevice(0x11, "GENERIC_TYPE_SWITCH_MULTILEVEL", "SPECIFIC_TYPE_POWER_SWITCH_MULTILEVEL", null, "SPECIFIC_TYPE_MOTOR_MULTIPOSITION",
                "SPECIFIC_TYPE_SCENE_SWITCH_MULTILEVEL", "SPECIFIC_TYPE_CLASS_A_MOTOR_CONTROL", "SPECIFIC_TYPE_CLASS_B_MOTOR_CONTROL",
                "SPECIFIC_TYPE_CLASS_C_MOTOR_CONTROL", "SPECIFIC_TYPE_FAN_SWITCH"),
            new GenericDevice(0x12, "GENERIC_TYPE_SWITCH_REMOTE", "SPECIFIC_TYPE_SWITCH_REMOTE_BINARY", "SPECIFIC_TYPE_SWITCH_REMOTE_MULTILEVEL",
                "SPECIFIC_TYPE_SWITCH_REMOTE_TOGGLE_BINARY", "SPECIFIC_TYPE_SWITCH_REMOTE_TOGGLE_MULTILEVEL"),
            new GenericDevice(0x20, "GENERIC_TYPE_SENSOR_BINARY", "SPECIFIC_TYPE_ROUTING_SENSOR_BINARY"),
            new GenericDevice(0x21, "GENERIC_TYPE_SENSOR_MULTILEVEL", "SPECIFIC_TYPE_ROUTING_SENSOR_MULTILEVEL", "SPECIFIC_TYPE_CHIMNEY_FAN"),
            new GenericDevice(0x40, "GENERIC_TYPE_ENTRY_CONTROL", "SPECIFIC_TYPE_DOOR_LOCK", "SPECIFIC_TYPE_ADVANCED_DOOR_LOCK", "SPECIFIC_TYPE_SECURE_KEYPAD_DOOR_LOCK"),
        };

        /// <summary>The generic device class with that key, or null.</summary>
        public static GenericDevice FindByKey(byte key) => Known.FirstOrDefault(g => g.Key == key);
    }
}

namespace Zensys.ZWave.Xml
{
    public static class BasicDeviceClass
    {
        public const byte Controller = 0x01, StaticController = 0x02, Slave = 0x03, RoutingSlave = 0x04;
    }

    public static class Basic
    {
        public const byte BASIC_SET = 0x01, BASIC_GET = 0x02, BASIC_REPORT = 0x03;
    }

    public static class Battery
    {
        public const byte BATTERY_GET = 0x02, BATTERY_REPORT = 0x03;
    }

    public static class BasicWindowCovering
    {
        public const byte BASIC_WINDOW_COVERING_START_LEVEL_CHANGE = 0x01, BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE = 0x02;
    }

    public static class BarrierOperator
    {
        public const byte BARRIER_OPERATOR_SET = 0x01, BARRIER_OPERATOR_GET = 0x02, BARRIER_OPERATOR_REPORT = 0x03,
            BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET = 0x04, BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT = 0x05,
            BARRIER_OPERATOR_SIGNAL_SET = 0x06, BARRIER_OPERATOR_SIGNAL_GET = 0x07, BARRIER_OPERATOR_SIGNAL_REPORT = 0x08;
    }
}

namespace Zensys.ZWave
{
    public static class MeterV1
    {
        /// <summary>Scales of an electric meter report.</summary>
        public enum ElectricMeterUnitTypes : byte
        {
            kWh = 0, KVAh = 1, Watt = 2, Pulses = 3, Voltage = 4, Amperes = 5, PowerFactor = 6
        }
    }

    public static class AssociationV2
    {
        /// <summary>Role types of the Z-Wave Plus Info report.</summary>
        public enum PlusRoleTypes : byte
        {
            PLUS_ROLE_TYPE_CENTRAL_STATIC_CONTROLLER = 0,
            PLUS_ROLE_TYPE_SUB_STATIC_CONTROLLER = 1,
            PLUS_ROLE_TYPE_PORTABLE_CONTROLLER = 2,
            PLUS_ROLE_TYPE_PORTABLE_REPORTING_CONTROLLER = 3,
            PLUS_ROLE_TYPE_PORTABLE_SLAVE = 4,
            PLUS_ROLE_TYPE_ALWAYS_ON_SLAVE = 5,
            PLUS_ROLE_TYPE_SLEEPING_REPORTING_SLAVE = 6,
            PLUS_ROLE_TYPE_SLEEPING_LISTENING_SLAVE = 7
        }

        public enum PlusNodeTypes : byte
        {
            PLUS_NODE_TYPE_ZWAVEPLUS_NODE = 0,
            PLUS_NODE_TYPE_ZWAVEPLUS_IP_ROUTER = 1,
            PLUS_NODE_TYPE_ZWAVEPLUS_IP_GATEWAY = 2
        }
    }
}
