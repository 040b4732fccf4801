using HomeSeer.PluginSdk.Features;

namespace HSPI_ZigbeePlus.FeaturePages
{
    /// <summary>
    /// Typed view over the keys sent when the front-end page loads.
    /// </summary>
    public class LoadFrontendJsonRequest : JsonRequest
    {
        protected const string HostnameKey = "hostname";

        public string Hostname
        {
            get => Get(HostnameKey);
            private set => Put(HostnameKey, value);
        }

        public LoadFrontendJsonRequest(JsonRequest request) : base(request)
        {
        }
    }
}
