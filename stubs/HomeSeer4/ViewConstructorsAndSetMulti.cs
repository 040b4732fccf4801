// Part 009's additions to the HS4 SDK stand-in: the view constructors the LIFX plug-in calls, and a host command that sends several controls in one SetIOMulti.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using HomeSeer.Jui.Types;
using HomeSeer.PluginSdk.Devices.Controls;
using Newtonsoft.Json;

namespace HomeSeer.Jui.Views
{
    public partial class SelectListView
    {
        [JsonConstructor]
        public SelectListView(string id, string label, IEnumerable<string> options) : this(id, label, options.ToList()) { }
    }

    public partial class ToggleView
    {
        [JsonConstructor]
        public ToggleView(string id, string label, bool value, EToggleType toggleType = EToggleType.Switch) : this(id, label, value)
        {
            ToggleType = toggleType;
        }
    }

    public partial class InputView
    {
        public InputView(string id, string label, object value, EInputType type) : this(id, label, value?.ToString() ?? "", type) { }
    }
}

namespace HomeSeer.PluginSdk
{
    public partial class HsHost
    {
        /// <summary>"setmulti REF VALUE [REF VALUE ...]": one SetIOMulti with a control a pair; VALUE is also the control string (a colour as RRGGBB).</summary>
        private static readonly bool SetMultiCommand = AddCommand("setmulti", (host, rest) =>
        {
            string[] words = rest.Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries);
            var events = new List<ControlEvent>();
            for (int i = 0; i + 1 < words.Length; i += 2)
            {
                double.TryParse(words[i + 1], NumberStyles.Float, CultureInfo.InvariantCulture, out double value);
                events.Add(new ControlEvent(int.Parse(words[i])) { ControlValue = value, ControlString = words[i + 1] });
            }
            host.Plugin.SetIOMulti(events);
            return "";
        });
    }
}
