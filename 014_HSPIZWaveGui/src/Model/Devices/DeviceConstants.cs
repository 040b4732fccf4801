/*
 * Holds the lowercase string keys used to name Z-Wave node data: command class lists, device
 * types, manufacturer and version fields, home and node ids, polling, scenes, wake-up and security
 * settings. A key only matches data stored under exactly the same text, so changing any value
 * breaks lookups made with the old one.
 */
namespace HSPI_ZWaveGui.Model.Devices {

    /// <summary>
    /// Device configuration constants
    /// </summary>
    public static class DeviceConstants {
        // COMMAND_CLASS_...
        public const string BasicType = "basictype";
        /// <summary>
        /// Each constant's value is its name in lowercase, with underscores used in some values but
        /// not in others.
        /// </summary>
        public const string Capability = "capability";
        public const string CcBasic = "ccbasic";
        public const string CcsScale = "ccs_scale";
        public const string CcsSubType = "ccs_subtype";
        public const string CcsType = "ccs_type";
        /// <summary>
        /// The "_secure" variants sit next to the plain lists of controlled and supported classes.
        /// </summary>
        public const string ClassesControlled = "classes_controlled";
        public const string ClassesControlledSecure = "classes_controlled_secure";
        public const string ClassesPresent = "classes_present";
        public const string ClassesSupported = "classes_supported";
        public const string ClassesSupportedSecure = "classes_supported_secure";
        public const string CommandClass = "commandclass";
        /// <summary>
        /// Instance and version keys share the "commandclass" prefix with CommandClass.
        /// </summary>
        public const string CommandClassInstance = "commandclass_instance";
        public const string CommandClassVersion = "commandclass_version";
        public const string GenericType = "generictype";
        public const string GotCcVersion = "gotccversion";
        public const string HomeId = "homeid";
        /// <summary>
        /// Manufacturer id, product id and product type are three separate keys sharing the
        /// "manufacturer_" prefix.
        /// </summary>
        public const string ManufacturerId = "manufacturer_id";
        public const string ManufacturerProdId = "manufacturer_prod_id";
        public const string ManufacturerProdType = "manufacturer_prod_type";

        public const string MultiChannelEndpointCaps = "multi_channel_endpoint_caps";
        public const string MultiInstanceInfo = "multi_instance_info";
        public const string NodeId = "node_id";
        /// <summary>
        /// The version keys share the "node_version" prefix and add a suffix for app, app string,
        /// library type, Z-Wave protocol and hardware.
        /// </summary>
        public const string NodeVersion = "node_version";
        public const string NodeVersionApp = "node_version_app";
        public const string NodeVersionAppString = "node_version_appstring";
        public const string NodeVersionLibType = "node_version_libtype";
        public const string NodeVersionZWave = "node_version_zwave";
        public const string NodeVersionHardware = "node_version_hardware";
        /// <summary>
        /// The firmware keys are numbered 0 to 2 and differ only in their last digit.
        /// </summary>
        public const string NodeVersionFirmSub0 = "node_version_firm_sub_0";
        public const string NodeVersionFirmSub1 = "node_version_firm_sub_1";
        public const string NodeVersionFirmSub2 = "node_version_firm_sub_2";
        public const string PollChanges = "pollchanges";
        public const string PollRate = "pollrate";
        public const string Relationship = "relationship";
        public const string Scene = "scene";
        public const string SceneButton = "scene_button";
        public const string SpecificType = "specifictype";
        public const string SecureClassesPresent = "secure_classes_present";
        public const string Security = "security";

        // COMMAND_CLASS_SECURITY_...
        public const string SecurityS2Enabled = "securitys2enabled";

        /// <summary>
        /// The S2 keys use no underscores, unlike most keys above.
        /// </summary>
        public const string SecurityS2SchemeForNode = "securitys2schemefornode";
        public const string SupportByte = "support_byte";
        /// <summary>
        /// These two differ only by suffix, naming byte- and ushort-sized support data.
        /// </summary>
        public const string SupportUShort = "support_ushort";
        public const string WakeUpSupport = "wakeup_support";
        public const string ZwPlusInfo = "zwplusinfo";
    }
}
