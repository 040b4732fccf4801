// Stand-in for the Z-Wave library's command-class names: the command class ids and command
// ids of the public Z-Wave specification, under the names the 013 plug-in uses (several names
// for one class are aliases of the same id).
namespace Zensys.ZWave.CommandClasses
{
    public enum Types : byte
    {
        COMMAND_CLASS_NO_OPERATION = 0x00,
        COMMAND_CLASS_BASIC = 0x20,
        COMMAND_CLASS_CONTROLLER_REPLICATION = 0x21,
        COMMAND_CLASS_APPLICATION_STATUS = 0x22,
        COMMAND_CLASS_SWITCH_BINARY = 0x25,
        COMMAND_CLASS_SWITCH_MULTILEVEL = 0x26,
        COMMAND_CLASS_SWITCH_ALL = 0x27,
        COMMAND_CLASS_SWITCH_TOGGLE_BINARY = 0x28,
        COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL = 0x29,
        COMMAND_CLASS_SCENE_ACTIVATION = 0x2B,
        COMMAND_CLASS_SCENE_ACTUATOR_CONF = 0x2C,
        COMMAND_CLASS_SCENE_CONTROLLER_CONF = 0x2D,
        COMMAND_CLASS_SENSOR_BINARY = 0x30,
        COMMAND_CLASS_SENSOR_MULTILEVEL = 0x31,
        COMMAND_CLASS_METER = 0x32,
        COMMAND_CLASS_SWITCH_COLOR = 0x33,
        COMMAND_CLASS_METER_PULSE = 0x35,
        COMMAND_CLASS_THERMOSTAT_HEATING = 0x38,
        COMMAND_CLASS_THERMOSTAT_MODE = 0x40,
        COMMAND_CLASS_THERMOSTAT_OPERATING_STATE = 0x42,
        COMMAND_CLASS_THERMOSTAT_SETPOINT = 0x43,
        COMMAND_CLASS_THERMOSTAT_FAN_MODE = 0x44,
        COMMAND_CLASS_THERMOSTAT_FAN_STATE = 0x45,
        COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE = 0x46,
        COMMAND_CLASS_THERMOSTAT_SETBACK = 0x47,
        COMMAND_CLASS_DOOR_LOCK_LOGGING = 0x4C,
        COMMAND_CLASS_SCHEDULE_ENTRY_LOCK = 0x4E,
        COMMAND_CLASS_BASIC_WINDOW_COVERING = 0x50,
        COMMAND_CLASS_SCHEDULE = 0x53,
        COMMAND_CLASS_TRANSPORT_SERVICE = 0x55,
        COMMAND_CLASS_CRC_16_ENCAP = 0x56,
        COMMAND_CLASS_ASSOCIATION_GRP_INFO = 0x59,
        COMMAND_CLASS_DEVICE_RESET_LOCALLY = 0x5A,
        COMMAND_CLASS_CENTRAL_SCENE = 0x5B,
        COMMAND_CLASS_ZWAVEPLUS_INFO = 0x5E,
        COMMAND_CLASS_MULTI_CHANNEL = 0x60,
        COMMAND_CLASS_DOOR_LOCK = 0x62,
        COMMAND_CLASS_USER_CODE = 0x63,
        COMMAND_CLASS_BARRIER_OPERATOR = 0x66,
        COMMAND_CLASS_WINDOW_COVERING = 0x6A,
        COMMAND_CLASS_IRRIGATION = 0x6B,
        COMMAND_CLASS_SUPERVISION = 0x6C,
        COMMAND_CLASS_ENTRY_CONTROL = 0x6F,
        COMMAND_CLASS_CONFIGURATION = 0x70,
        COMMAND_CLASS_NOTIFICATION = 0x71,
        COMMAND_CLASS_MANUFACTURER_SPECIFIC = 0x72,
        COMMAND_CLASS_POWERLEVEL = 0x73,
        COMMAND_CLASS_INCLUSION_CONTROLLER = 0x74,
        COMMAND_CLASS_PROTECTION = 0x75,
        COMMAND_CLASS_LOCK = 0x76,
        COMMAND_CLASS_NODE_NAMING = 0x77,
        COMMAND_CLASS_SOUND_SWITCH = 0x79,
        COMMAND_CLASS_FIRMWARE_UPDATE_MD = 0x7A,
        COMMAND_CLASS_BATTERY = 0x80,
        COMMAND_CLASS_CLOCK = 0x81,
        COMMAND_CLASS_HAIL = 0x82,
        COMMAND_CLASS_WAKE_UP = 0x84,
        COMMAND_CLASS_ASSOCIATION = 0x85,
        COMMAND_CLASS_VERSION = 0x86,
        COMMAND_CLASS_INDICATOR = 0x87,
        COMMAND_CLASS_PROPRIETARY = 0x88,
        COMMAND_CLASS_LANGUAGE = 0x89,
        COMMAND_CLASS_TIME = 0x8A,
        COMMAND_CLASS_TIME_PARAMETERS = 0x8B,
        COMMAND_CLASS_GEOGRAPHIC_LOCATION = 0x8C,
        COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION = 0x8E,
        COMMAND_CLASS_MULTI_CMD = 0x8F,
        COMMAND_CLASS_ENERGY_PRODUCTION = 0x90,
        COMMAND_CLASS_MANUFACTURER_PROPRIETARY = 0x91,
        COMMAND_CLASS_SCREEN_MD = 0x92,
        COMMAND_CLASS_SCREEN_ATTRIBUTES = 0x93,
        COMMAND_CLASS_SIMPLE_AV_CONTROL = 0x94,
        COMMAND_CLASS_SECURITY = 0x98,
        COMMAND_CLASS_SENSOR_ALARM = 0x9C,
        COMMAND_CLASS_SILENCE_ALARM = 0x9D,
        COMMAND_CLASS_SENSOR_CONFIGURATION = 0x9E,
        COMMAND_CLASS_SECURITY_2 = 0x9F,
        COMMAND_CLASS_MARK = 0xEF,
        COMMAND_CLASS_NON_INTEROPERABLE = 0xF0,
        ALARM = 0x71,
        APPLICATION_STATUS = 0x22,
        ASSOCIATION = 0x85,
        ASSOCIATION_GRP_INFO_V3 = 0x59,
        ASSOCIATION_V2 = 0x85,
        BARRIER_OPERATOR = 0x66,
        BASIC = 0x20,
        BASIC_WINDOW_COVERING = 0x50,
        BATTERY = 0x80,
        BINARY_SWITCH = 0x25,
        BINARY_TOGGLE_SWITCH = 0x28,
        CC_FirmwareUpdateMeta = 0x7A,
        CC_Name = 0x77,
        CC_POWER_LEVEL = 0x73,
        CC_SceneControllerConf = 0x2D,
        CC_ZWavePlusInfo = 0x5E,
        CENTRAL_SCENE = 0x5B,
        CLIMATE_CONTROL_SCHEDULE = 0x46,
        CLIMATE_CONTROL_SCHEDULE_V3 = 0x46,
        CLOCK = 0x81,
        CLOCK_V1 = 0x81,
        COMMAND_CLASS_ALARM = 0x71,
        COMMAND_CLASS_ASSOCIATION_V1 = 0x85,
        COMMAND_CLASS_COLOR_CONTROL = 0x33,
        COMMAND_CLASS_IRRIGATION_V2 = 0x6B,
        COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2 = 0x8E,
        COMMAND_CLASS_MULTI_CHANNEL_V2 = 0x60,
        COMMAND_CLASS_MULTI_INSTANCE = 0x60,
        COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION = 0x8E,
        COMMAND_CLASS_NOTIFICATION_V3 = 0x71,
        COMMAND_CLASS_NOTIFICATION_V4 = 0x71,
        COMMAND_CLASS_SCENE = 0x2B,
        COMMAND_CLASS_SWITCH_MULTILEVEL_V3 = 0x26,
        COMMAND_CLASS_ZWAVE_PLUS_INFO = 0x5E,
        CONFIGURATION = 0x70,
        CONTROLLER_REPLICATION = 0x21,
        ColorControl = 0x33,
        Color_Control = 0x33,
        Colour_Control = 0x33,
        CommandClass_SimpleAVControl = 0x94,
        Configuration_V1 = 0x70,
        DEVICE_RESET_LOCALLY_V1 = 0x5A,
        DOOR_LOCK = 0x62,
        DOOR_LOCK_LOGGING = 0x4C,
        DoorLockLogging = 0x4C,
        DoorLogging = 0x4C,
        Doorlock = 0x62,
        ENTRY_CONTROL = 0x6F,
        FIRMWARE_UPDATE_MD = 0x7A,
        FIRMWARE_UPDATE_MD_V5 = 0x7A,
        INCLUSION_CONTROLLER = 0x74,
        INVALID = 0xFF,
        IRRIGATION = 0x6B,
        Indicator = 0x87,
        IrrigationSystem = 0x6B,
        LOCK = 0x76,
        MANUFACTURER_PROPRIETARY = 0x91,
        MANUFACTURER_SPECIFIC = 0x72,
        MARK = 0xEF,
        METER = 0x32,
        METER_PULSE = 0x35,
        METER_V1 = 0x32,
        MULTILEVEL_SENSOR = 0x31,
        MULTILEVEL_SWITCH = 0x26,
        MULTILEVEL_TOGGLE_SWITCH = 0x29,
        MULTI_CHANNEL_ASSOCIATION = 0x8E,
        MULTI_CHANNEL_ASSOCIATION_V3 = 0x8E,
        MULTI_CHANNEL_V3 = 0x60,
        MULTI_CHANNEL_V4 = 0x60,
        MULTI_CMD = 0x8F,
        MULTI_INSTANCE_ASSOCIATION = 0x8E,
        ManufacturerSpecific = 0x72,
        MultiChannelAssociation = 0x8E,
        MultiInstanceAssociation = 0x8E,
        Multi_Channel = 0x60,
        Multilevel_Thermostat_Fan_Mode = 0x44,
        Multilevel_Thermostat_Mode = 0x40,
        Multilevel_Thermostat_Setback = 0x47,
        NODE_NAMING = 0x77,
        NODE_NAMING_AND_LOCATION = 0x77,
        NOP = 0x00,
        NOTIFICATION = 0x71,
        NOT_AVAILABLE = 0xFF,
        POWERLEVEL = 0x73,
        PROTECTION_V2 = 0x75,
        Power_Level = 0x73,
        Protection = 0x75,
        SCENE_ACTIVATION = 0x2B,
        SCENE_ACTUATOR_CONF = 0x2C,
        SCENE_ACTUATOR_CONF_V1 = 0x2C,
        SCENE_CONTROLLER_CONF = 0x2D,
        SCREEN_MD = 0x92,
        SECURITY = 0x98,
        SECURITY_2 = 0x9F,
        SENSORBINARY = 0x30,
        SENSOR_ALARM = 0x9C,
        SENSOR_BINARY = 0x30,
        SENSOR_MULTILEVEL = 0x31,
        SIMPLE_AV_CONTROL = 0x94,
        SOUND_SWITCH = 0x79,
        SWITCH_ALL = 0x27,
        SWITCH_BINARY = 0x25,
        SWITCH_MULTILEVEL = 0x26,
        SWITCH_TOGGLE_BINARY = 0x28,
        SWITCH_TOGGLE_MULTILEVEL = 0x29,
        SceneActivation = 0x2B,
        SceneActuatorConf = 0x2C,
        SceneActuatorConfiguration = 0x2C,
        SceneControllerConf = 0x2D,
        SceneControllerConfig = 0x2D,
        SceneControllerConfiguration = 0x2D,
        ScreenMd = 0x92,
        Screen_Meter = 0x92,
        SecurityS2 = 0x9F,
        SensorAlarm = 0x9C,
        SensorMultiLevel = 0x31,
        SimpleAVControl = 0x94,
        SoundSwitch = 0x79,
        SwitchAll = 0x27,
        SwitchBinary = 0x25,
        SwitchMultilevel = 0x26,
        SwitchToggleMultilevel = 0x29,
        THERMOSTAT_FAN_MODE = 0x44,
        THERMOSTAT_FAN_STATE = 0x45,
        THERMOSTAT_MODE = 0x40,
        THERMOSTAT_OPERATING_STATE = 0x42,
        THERMOSTAT_SETBACK = 0x47,
        THERMOSTAT_SETPOINT = 0x43,
        TIME_OFFSET = 0x8A,
        TIME_PARAMETERS_V1 = 0x8B,
        TIME_V2 = 0x8A,
        TRANSPORT_SERVICE_V2 = 0x55,
        ThermostatFanMode = 0x44,
        ThermostatFanState = 0x45,
        ThermostatMode = 0x40,
        ThermostatOperatingState = 0x42,
        ThermostatSetback = 0x47,
        ThermostatSetpoint = 0x43,
        Thermostat_Heating = 0x38,
        Thermostat_Setpoint_x43 = 0x43,
        Time = 0x8A,
        Time_Family = 0x8A,
        Time_Parameters = 0x8B,
        USER_CODE = 0x63,
        Undefined = 0xFF,
        UserCode = 0x63,
        User_Code_V1 = 0x63,
        VERSION_V2 = 0x86,
        VOID_CC = 0xFF,
        Version = 0x86,
        WAKEUP_V1 = 0x84,
        WAKE_UP = 0x84,
        WAKE_UP_V2 = 0x84,
        WakeUp = 0x84,
        Window_Covering = 0x6A,
        ZWAVEPLUS_INFO_V2 = 0x5E,
        ZWAVE_COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION = 0x8E,
        ZWPULSE_METER = 0x35,
        ctFanMode = 0x44,
        ctFanState = 0x45,
        ctThermostatMode = 0x40,
        ctThermostatOperatingState = 0x42,
        ctThermostatSetback = 0x47,
        ctThermostatSetpoint = 0x43,
        /// <summary>148, as the plug-in names it.</summary>
        COMMAND_CLASS_SENSOR_PULSE_METER = 0x94,
    }

    public static class TimeCmd
    {
        public const byte TIME_GET = 0x01, TIME_REPORT = 0x02, DATE_GET = 0x03, DATE_REPORT = 0x04,
            TIME_OFFSET_SET = 0x05, TIME_OFFSET_GET = 0x06, TIME_OFFSET_REPORT = 0x07;
    }

    public static class TimeParametersCmd
    {
        public const byte TIME_PARAMETERS_SET = 0x01, TIME_PARAMETERS_GET = 0x02, TIME_PARAMETERS_REPORT = 0x03;
    }

    public static class UserCodeCmd
    {
        public const byte USER_CODE_SET = 0x01, USER_CODE_GET = 0x02, USER_CODE_REPORT = 0x03,
            USERS_NUMBER_GET = 0x04, USERS_NUMBER_REPORT = 0x05;
    }

    /// <summary>
    /// Only the version 1 and 2 commands are here; the Version command class of the Z-Wave
    /// specification, from version 3, also has Capabilities Get and Report (0x15, 0x16) and Z-Wave
    /// Software Get and Report (0x17, 0x18).
    /// </summary>
    public static class VersionCmd
    {
        public const byte VERSION_GET = 0x11, VERSION_REPORT = 0x12, VERSION_COMMAND_CLASS_GET = 0x13,
            VERSION_COMMAND_CLASS_REPORT = 0x14;
    }

    /// <summary>Clock and door lock logging command ids.</summary>
    public enum CommandAction : byte
    {
        DoorLogRecordGet = 0x03,
        ClockSet = 0x04,
        ClockGet = 0x05,
        ClockReport = 0x06
    }

    public static class ColorControl
    {
        public enum CommandTypes : byte
        {
            Colour_Control_Capability_Get = 0x01,
            Colour_Control_Capability_Report = 0x02,
            Colour_Control_State_Get = 0x03,
            Colour_Control_State_Report = 0x04,
            Colour_Control_Set = 0x05,
            Colour_Control_Start_Level_Change = 0x06,
            Colour_Control_Stop_Level_Change = 0x07
        }
    }

    /// <summary>
    /// Only Segment Request and Segment Complete are built here; the Transport Service version 2
    /// class of the Z-Wave specification also has First Segment (0xC0), Subsequent Segment (0xE0)
    /// and Segment Wait (0xF0), which this stub leaves out.
    /// </summary>
    public static class COMMAND_CLASS_TRANSPORT_SERVICE_V2
    {
        /// <summary>Segment Request: asks the sender to send the segment at datagram offset again.</summary>
        public class COMMAND_SEGMENT_REQUEST
        {
            public class SessionFields
            {
                public byte sessionId;
                public byte datagramOffset1;
            }

            public SessionFields properties2 = new SessionFields();
            public byte datagramOffset2;

            public static implicit operator byte[](COMMAND_SEGMENT_REQUEST r)
            {
                return new byte[] { 0x55, 0xC8,
                    (byte)(((r.properties2.sessionId & 0x0F) << 4) | (r.properties2.datagramOffset1 & 0x07)),
                    r.datagramOffset2 };
            }
        }

        /// <summary>Segment Complete: tells the sender that every segment of the session arrived.</summary>
        public class COMMAND_SEGMENT_COMPLETE
        {
            public class SessionFields
            {
                public byte sessionId;
            }

            public SessionFields properties2 = new SessionFields();

            public static implicit operator byte[](COMMAND_SEGMENT_COMPLETE c)
            {
                return new byte[] { 0x55, 0xE8, (byte)((c.properties2.sessionId & 0x0F) << 4) };
            }
        }
    }

    public static class COMMAND_CLASS_INCLUSION_CONTROLLER
    {
        /// <summary>Complete: the step that was asked for and its status.</summary>
        public class COMPLETE
        {
            public byte stepId;
            public byte status;

            public static implicit operator byte[](COMPLETE c)
            {
                return new byte[] { 0x74, 0x02, c.stepId, c.status };
            }
        }
    }
}

namespace Zensys.ZWave.BasicApplication.Security
{
    /// <summary>The S2 message extensions to add to an encapsulated frame.</summary>
    public class Extensions { }
}
