using HomeSeer.PluginSdk.Features;

namespace HSPI_ZigbeePlus.FeaturePages
{
    /// <summary>
    /// Typed view over the keys sent by the back-end page's Save Settings button.
    /// </summary>
    public class SaveAdapterSettingsJsonRequest : JsonRequest
    {
        protected const string SerialPortKey = "serial-port";
        protected const string AdapterTypeKey = "adapter-type";

        public string SerialPort
        {
            get => Get(SerialPortKey);
            private set => Put(SerialPortKey, value);
        }

        public string AdapterType
        {
            get => Get(AdapterTypeKey);
            private set => Put(AdapterTypeKey, value);
        }

        public SaveAdapterSettingsJsonRequest(JsonRequest request) : base(request)
        {
        }
    }
}
