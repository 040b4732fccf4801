// Stand-in for the HS4 SDK: what part 010 (SmartThings) needs beyond the rest of stubs/HomeSeer4.
using System.Collections.Generic;
namespace HomeSeer.PluginSdk.Pages
{
    /// <summary>Part 010 imports this namespace and calls nothing in it; this gives it one type.</summary>
    internal static class PagesNamespace
    {
    }
}

namespace HomeSeer.PluginSdk.Devices
{
    public partial class AbstractHsDevice
    {
        /// <summary>Texts that fill the additional-data tokens of the status (a unit, say).</summary>
        public List<string> AdditionalStatusData { get; set; } = new List<string>();
    }

    public partial class HsFeature
    {
        /// <summary>The token in a label or suffix that HomeSeer replaces with AdditionalStatusData[index].</summary>
        public static string GetAdditionalDataToken(int index) => "@%" + index + "@";
    }
}

namespace HomeSeer.PluginSdk.Devices.Controls
{
    public partial class StatusControl
    {
        /// <summary>The control sets the value but is not shown as the feature's status.</summary>
        public bool IsInvalidStatusTarget { get; set; }

        public bool HasAdditionalData { get; set; }
    }

    public partial class StatusGraphic
    {
        public bool HasAdditionalData { get; set; }
    }
}

namespace HomeSeer.PluginSdk
{
    public partial class HsHost
    {
        /// <summary>"setstring REF TEXT": controls a feature with a text, as a colour picker sends its colour.</summary>
        private static readonly bool SetStringCommand = AddCommand("setstring", (host, rest) =>
        {
            string[] args = rest.Split(new[] { ' ' }, 2);
            host.Plugin.SetIOMulti(new List<Devices.Controls.ControlEvent> { new Devices.Controls.ControlEvent(int.Parse(args[0])) { ControlString = args[1] } });
            return "";
        });
    }
}
