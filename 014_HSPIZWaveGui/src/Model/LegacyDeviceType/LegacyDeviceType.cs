using System.Linq;

namespace HSPI_ZWaveGui.Model.LegacyDeviceType {
    /// <summary>
    /// Device capabilities (obsolete)
    /// </summary>
    public enum ECapabilities {
        /// <summary>
        /// Capability for INput / OUTput devices - have an XYZ_Value property which can be either read from, or controlled.
        /// </summary>
        CA_IO = 4,

        /// <summary>
        /// Capability for security devices - e.g. sirens
        /// </summary>
        CA_Security = 8,

        /// <summary>
        /// Capability for thermostat devices
        /// </summary>
        CA_Thermostat = 16,

        /// <summary>
        /// Capability for music device systems
        /// </summary>
        CA_Music = 32,

        /// <summary>
        /// Capability for audio/video switch devices - e.g. multi-room/multi-device audio/video distribution systems
        /// </summary>
        CA_SourceSwitch = 64
    }

    /// <summary>
    /// APIs built into a device
    /// </summary>
    public enum EDeviceApi {
        /// <summary>
        /// No Device API present.
        /// </summary>
        No_API = 0,

        /// <summary>
        /// Indicator showing that the Plugin_Data property is present.
        /// </summary>
        Plug_In = 4,

        /// <summary>
        /// Device is a thermostat - reports/sets temperature
        /// </summary>
        Thermostat = 16,

        /// <summary>
        /// Device has ONLY the Device_Type_Media_... properties
        /// </summary>
        Media = 32,

        /// <summary>
        /// Device is a security device - uses Device_Type_Security_... properties
        /// </summary>
        Security = 8,

        /// <summary>
        /// Device is a source switch - allows multiple zones and routing from/to sources
        /// </summary>
        SourceSwitch = 64,

        /// <summary>
        /// Indicates that this device communicates via HS's Script API - settings in Device_Type_Script_...
        /// </summary>
        Script = 128,

        /// <summary>
        /// Indicates that this device communicates energy information - watts, voltage, amps, etc.
        /// </summary>
        Energy = 256
    }

    /// <summary>
    /// Plugin security area / alarm partition
    /// </summary>
    public enum EDeviceSubTypeSecurityArea {
        /// <summary>
        /// Invalid
        /// </summary>
        Invalid = 0,

        // Primary security alarm partition
        PRIMARY = 1,

        // Secondary security alarm partitions (2+)
        Area_Partition_2 = 2,
        Area_Partition_3 = 3,
        Area_Partition_4 = 4,
        Area_Partition_5 = 5,
        Area_Partition_6 = 6,
        Area_Partition_7 = 7,
        Area_Partition_8 = 8,
        Area_Partition_9 = 9
    }

    /// <summary>
    /// Plugin setpoint devices subtypes
    /// </summary>
    public enum EDeviceSubTypeSetpoint {
        /// <summary>
        /// Invalid device type
        /// </summary>
        Invalid = 0,

        // SetPoint types (Thermostats)
        Heating_1 = 1,

        Cooling_1 = 2,
        Furnace = 7,
        Dry_Air = 8,
        Moist_Air = 9,
        Auto_Changeover = 10,
        Energy_Save_Heat = 11,
        Energy_Save_Cool = 12,
        Away_Heating = 13
    }

    /// <summary>
    /// Plugin temperature device/sensor varieties
    /// </summary>
    public enum EDeviceSubTypeTemperature {
        /// <summary>
        /// Temperature
        /// </summary>
        Temperature = 0,

        /// <summary>
        /// Temperature (model variant - former legacy zwcc_temp_v1)
        /// </summary>
        Temperature_1 = 1,     // model variant, formerly zwcc_temp_v1

        /// <summary>
        /// Temperature (other)
        /// </summary>
        Other_Temperature = 2,

        /// <summary>
        /// reserved
        /// </summary>
        _Unused_3 = 3,

        /// <summary>
        /// reserved
        /// </summary>
        _Unused_4 = 4,

        /// <summary>
        /// Relative humidity / humidity / RH
        /// </summary>
        Humidity = 5           // relative humidity / humidity / RH
    }

    /// <summary>
    /// Plugin energy types identify the hs.Get_DeviceInfoPlus(device_ref, DT_Energy, model) call that should be made to retrieve the energy data
    /// </summary>
    public enum EDeviceTypeEnergy {
        /// <summary>
        /// Used when complete energy monitoring model is to be returned (NOT LIGHTWEIGHT)
        /// </summary>
        Watts = 1,    // NEW, Used when complete energy monitoring model is to be returned (NOT LIGHTWEIGHT)

        /// <summary>
        /// Used when complete energy monitoring model is to be returned (NOT LIGHTWEIGHT)
        /// </summary>
        Amps = 2,    // NEW, Used when complete energy monitoring model is to be returned (NOT LIGHTWEIGHT)

        /// <summary>
        /// Used when complete energy monitoring model is to be returned (NOT LIGHTWEIGHT)
        /// </summary>
        Volts = 3,    // NEW, Used when complete energy monitoring model is to be returned (NOT LIGHTWEIGHT)

        /// <summary>
        /// Former DeviceTypeInfo model "ed_watts_v1" 
        /// </summary>
        KWH = 4,    // Former legacy ed_watts_v1 (DeviceTypeInfo model)

        /// <summary>
        /// Used solely if energy is directly graphed
        /// </summary>
        Graphing = 5     // NEW, Used solely if energy is directly graphed
    }

    /// <summary>
    /// Media device values (former legacy)
    /// </summary>
    public enum EDeviceTypeMedia {
        /// <summary>
        /// Media player status data
        /// </summary>
        Player_Status = 1,

        /// <summary>
        /// Additional status data, such as album, artist, genre, etc.
        /// </summary>
        Player_Status_Additional = 2,

        /// <summary>
        /// Player control actions (play, pause, skip, stop, rewind, etc.)
        /// </summary>
        Player_Control = 3,
        Player_Volume = 4,
        Player_Shuffle = 5,
        Player_Repeat = 6,
        Media_Genre = 7,
        Media_Album = 8,
        Media_Artist = 9,
        Media_Track = 10,
        Media_Playlist = 11,
        Media_Type = 12,

        /// <summary>
        /// Media player output selector controls
        /// </summary>
        Media_Selector_Control = 20,
        Root = 99
    }

    /// <summary>
    /// Plugin device types
    /// </summary>
    public enum EDeviceTypePlugin {
        /// <summary>
        /// reserved
        /// </summary>
        Root = 999
    }

    /// <summary>
    /// Plugin script device types
    /// </summary>
    public enum EDeviceTypeScript {
        /// <summary>
        /// Disabled
        /// </summary>
        Disabled = 0,

        /// <summary>
        /// Run on any change
        /// </summary>
        Run_On_Any_Change = 1,

        /// <summary>
        /// Run on value change
        /// </summary>
        Run_On_Value_Change = 2,

        /// <summary>
        /// Run on string change
        /// </summary>
        Run_On_String_Change = 3
    }

    /// <summary>
    /// Plugins security device types
    /// </summary>
    public enum EDeviceTypeSecurity {
        /// <summary>
        /// Alarm
        /// </summary>
        Alarm = 1,

        /// <summary>
        /// Arms or disarms a security partition
        /// </summary>
        Arming = 10,

        /// <summary>
        /// Keypad
        /// </summary>
        Keypad = 20,

        /// <summary>
        /// Perimeter zone (entry doors / windows)
        /// </summary>
        Zone_Perimeter = 30,

        /// <summary>
        /// Perimeter zone (entry doors / windows w/ exit/entry delay)
        /// </summary>
        Zone_Perimeter_Delay = 31,

        /// <summary>
        /// Interior zone (inside doors normally closed)
        /// </summary>
        Zone_Interior = 32,

        /// <summary>
        /// Interior zone (inside doors normally closed w/ exit/entry delay)
        /// </summary>
        Zone_Interior_Delay = 33,

        /// <summary>
        /// Auxiliary zone
        /// </summary>
        Zone_Auxiliary = 34,

        /// <summary>
        /// Zone type not in list
        /// </summary>
        Zone_Other = 35,

        /// <summary>
        /// Safety smoke
        /// </summary>
        Zone_Safety_Smoke = 40,

        /// <summary>
        /// Safety carbon monoxide
        /// </summary>
        Zone_Safety_CO = 41,

        /// <summary>
        /// Safety carbon dioxide
        /// </summary>
        Zone_Safety_CO2 = 42,

        /// <summary>
        /// Other safety device
        /// </summary>
        Zone_Safety_Other = 43,

        /// <summary>
        /// Output dry switch contact
        /// </summary>
        Output_Relay = 50,

        /// <summary>
        /// Output other
        /// </summary>
        Output_Other = 51,

        /// <summary>
        /// Communicator
        /// </summary>
        Communicator = 60,

        /// <summary>
        /// Siren
        /// </summary>
        Siren = 70,

        /// <summary>
        /// Root
        /// </summary>
        Root = 99
    }

    /// <summary>
    /// Plugin source switch device subtypes - not derrived from enumerator
    /// </summary>
    public enum EDeviceTypeSourceSwitch {
        /// <summary>
        /// Invalid
        /// </summary>
        Invalid = 0,

        /// <summary>
        /// Localized system setting
        /// </summary>
        System = 1,

        /// <summary>
        /// Source (query is.Append(Source_XX, "-ext") for extended info)
        /// </summary>
        Source = 10,

        /// <summary>
        /// Extended source info - level, channel count, icon, etc.
        /// </summary>
        Source_Extended = 15,

        /// <summary>
        /// Zone (query is.Append(Zone_XX, "-ext") for extended info)
        /// </summary>
        Zone = 20,

        /// <summary>
        /// Extended zone info - level, mute, etc.
        /// </summary>
        Zone_Extended = 25,

        /// <summary>
        /// Root
        /// </summary>
        Root = 99
    }

    /// <summary>
    /// Plugin thermostat device control subtypes
    /// </summary>
    public enum EDeviceTypeThermostat {
        Operating_State = 1,
        Temperature = 2,
        Mode_Set = 3,
        Fan_Mode_Set = 4,
        Fan_Status = 5,
        Setpoint = 6,
        RunTime = 7,
        Hold_Mode = 8,
        Operating_Mode = 9,
        Additional_Temperature = 10,
        Setback = 11,
        Filter_Remind = 12,
        Root = 99
    }
}
