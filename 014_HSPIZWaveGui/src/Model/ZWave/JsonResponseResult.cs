namespace HSPI_ZWaveGui.Model.ZWave
{
    /// <summary>
    /// Build this outside of the class because it is automatically processed by NewtonSoft
    /// </summary>
    public class JsonResponseResult
    {
        /// <summary>
        /// Field names map to JSON keys by name. Newtonsoft matches them case-insensitively when
        /// deserializing.
        /// </summary>
        public string Response;
        public string rootref;
    }
}
