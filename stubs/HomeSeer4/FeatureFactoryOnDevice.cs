// Stand-in for the HS4 SDK: what part 004 (Google Nest) needs beyond the rest of stubs/HomeSeer4.
namespace HomeSeer.PluginSdk.Events
{
    /// <summary>Part 004 imports this namespace and calls nothing in it; this gives it one type.</summary>
    internal static class EventsNamespace
    {
    }
}

namespace HomeSeer.PluginSdk.Devices
{
    public partial class FeatureFactory
    {
        /// <summary>A new feature of the plug-in, on the device of that ref.</summary>
        public static FeatureFactory CreateFeature(string pluginId, int deviceRef) => CreateFeature(pluginId).OnDevice(deviceRef);
    }
}
