namespace HSPI_ZWaveGui.Model.ZWave {

    /// <summary>
    /// Z-Wave Process function keys - these need to have the same string value as the process names in the JSON files of the Z-Wave plugin.
    /// </summary>
    public static class ControllerFunctionKeys {
        /// <summary>
        /// Z-Wave include process
        /// </summary>
        public const string Add = "add";

        /// <summary>
        /// Z-Wave exclude process
        /// </summary>
        public const string Remove = "remove";

        /// <summary>
        /// Z-Wave unsecure device inclusion process
        /// </summary>
        public const string AddUnsecure = "addunsecure";

        /// <summary>
        /// Z-Wave node test on all devices
        /// </summary>
        public const string NodeTest = "nodetest";

        /// <summary>
        /// Z-Wave optimize all devices and restart the interface
        /// </summary>
        public const string Optimize = "optimize";

        /// <summary>
        /// Z-Wave fully optimize all devices
        /// </summary>
        public const string OptimizeFull = "optimizefull";

        /// <summary>
        /// Restart a Z-Wave interface
        /// </summary>
        public const string RestartInterface = "restartinterface";
    }
}
