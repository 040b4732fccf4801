namespace HSPI_ZWaveGui {
    public static class Global {
        public const string PluginId = "z-wave-gui";
        public const string PluginName = "Z-Wave UI";

        public const string SettingsIniFileName = "z-wave-gui.ini";
        public const string SettingsIniSection = "Settings";

        public const string ZWaveServicePluginName = "Z-Wave";

        public const string RequiredZwaveServicePluginVersion = "3.0.6.0";

        #region Config Keys and Defaults

        // NOTE:  It's important that all config keys have the same value as below regardless of how we set the values
        //        so that this plugin's settings file and the HS3 configuration page are "sync'd".

        public const string ConfigTargetInterfaceKey = "zwg-target-interface-unique";
        public const string ConfigTargetInterfaceIndexKey = "zwg-target-interface-index";

        public const string ConfigShowLegacyMenuKey = "zwg-show-legacy-menu";

        public const string ConfigShowLegacyDeviceConfigPageKey = "zwg-show-legacy-device-config-page";

        public const string DefaultTargetInterfaceUnique = "";
        public const bool DefaultShowLegacyMenu = false;
        public const bool DefaultShowLegacyDeviceConfigPage = false;

        #endregion Config Keys and Defaults

        #region No Interfaces Error
        // The error text to use when there are no enabled Z-Wave interfaces present.
        public const string NoInterfacesErrorText = "No enabled Z-Wave interfaces detected. Make sure your Z-Wave Service is configured correctly and restart this plugin.";

        #endregion No Interfaces Error

        #region Feature Titles

        // These titles need to be the same as in Z-wave plugin feature titles
        public const string AddDeviceFeatureTitle = "Add Device";

        public const string RemoveDeviceFeatureTitle = "Remove Device";

        public const string AdvancedFunctionsFeatureTitle = "Advanced Functions";

        public const string UpdateFirmwareFeatureTitle = "Update Firmware";

        #endregion Feature Titles
    }
}
