// Stand-in for the Z-Wave library's device class names: generic and basic device class ids of
// the public Z-Wave specification, under the names the 013 plug-in uses.
namespace Zensys.ZWave.GenericDevices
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
