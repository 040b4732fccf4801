// Stand-in for the HS3 SDK's Scheduler types: the host's device record, its enumerator and the jQuery page controls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using HomeSeerAPI;

namespace Scheduler.Classes
{
    /// <summary>One device property that Visual Basic reads and sets as dv.Name(hs); the argument is the host, which the stand-in ignores.</summary>
    [Serializable]
    public partial class HSProperty<T>
    {
        T value;
        public HSProperty(T initial = default) { value = initial; }
        public T this[object hs] { get => value; set => this.value = value; }
    }

    [Serializable]
    public partial class DeviceClass
    {
        public HSProperty<int> Ref { get; } = new HSProperty<int>();
        public HSProperty<string> Name { get; } = new HSProperty<string>("");
        public HSProperty<string> Address { get; } = new HSProperty<string>("");
        public HSProperty<string> Code { get; } = new HSProperty<string>("");
        public HSProperty<string> Interface { get; } = new HSProperty<string>("");
        public HSProperty<string> InterfaceInstance { get; } = new HSProperty<string>("");
        public HSProperty<string> Device_Type_String { get; } = new HSProperty<string>("");
        public HSProperty<DeviceTypeInfo_m.DeviceTypeInfo> DeviceType_Set { get; } = new HSProperty<DeviceTypeInfo_m.DeviceTypeInfo>();
        public HSProperty<DateTime> Last_Change { get; } = new HSProperty<DateTime>();
        public HSProperty<bool> Can_Dim { get; } = new HSProperty<bool>();
        public HSProperty<bool> Status_Support { get; } = new HSProperty<bool>();
        public HSProperty<PlugExtraData.clsPlugExtraData> PlugExtraData_Set { get; } = new HSProperty<PlugExtraData.clsPlugExtraData>(new PlugExtraData.clsPlugExtraData());

        // Held by the host: value, string, status/graphic pairs and MISC flags.
        public double Value;
        public string DeviceString = "";
        public List<VSVGPairs.VSPair> VSPairs = new List<VSVGPairs.VSPair>();
        public List<VSVGPairs.VGPair> VGPairs = new List<VSVGPairs.VGPair>();
        public Enums.dvMISC MISC;

        public PlugExtraData.clsPlugExtraData PlugExtraData_Get(object hs) => PlugExtraData_Set[hs];
        /// <summary>
        /// The hs argument is ignored here as well, so the flag changes only this object's MISC
        /// field, whereas HS3 writes the change through to the host's device.
        /// </summary>
        public void MISC_Set(object hs, Enums.dvMISC flag) => MISC |= flag;
        public void MISC_Clear(object hs, Enums.dvMISC flag) => MISC &= ~flag;
        public bool MISC_Check(object hs, Enums.dvMISC flag) => (MISC & flag) != 0;

        /// <summary>The status text HomeSeer shows: the status pair that holds the value (with the device's scale where it has one), else the device string, else the value.</summary>
        public string StatusText()
        {
            var pair = VSPairs.FirstOrDefault(p => p.ControlStatus != ePairStatusControl.Control && p.Holds(Value));
            if (pair != null && pair.HasScale) return pair.StatusText(Value).Replace("@S@", ScaleText[null]);
            return pair != null ? pair.StatusText(Value) : DeviceString != "" ? DeviceString : Value.ToString();
        }
    }

    public partial class clsDeviceEnumeration
    {
        readonly List<DeviceClass> devices;
        int next;
        public clsDeviceEnumeration(IEnumerable<DeviceClass> devices) { this.devices = devices.ToList(); }
        public bool Finished => next >= devices.Count;
        public DeviceClass GetNext() => Finished ? null : devices[next++];
    }
}

namespace Scheduler
{
    /// <summary>Page controls that render themselves as HTML form elements.</summary>
    public partial class clsJQuery
    {
        public partial class jqDropList
        {
            public string id, pageName;
            public bool submitForm, autoPostBack;
            readonly StringBuilder options = new StringBuilder();
            public jqDropList(string name, string pageName, bool submitForm) { id = name; this.pageName = pageName; this.submitForm = submitForm; }
            public void AddItem(string text, string value, bool selected)
                => options.Append($"<option value=\"{HttpUtility.HtmlAttributeEncode(value)}\"{(selected ? " selected" : "")}>{HttpUtility.HtmlEncode(text)}</option>");
            /// <summary>
            /// pageName and submitForm are stored but never rendered, and autoPostBack only adds a
            /// data attribute, whereas the SDK's jqDropList emits the script that posts a change
            /// back to its page.
            /// </summary>
            public string Build() => $"<select id=\"{id}\" name=\"{id}\"{(autoPostBack ? " data-autopostback=\"true\"" : "")}>{options}</select>";
        }

        public partial class jqTextBox
        {
            public string id, type, defaultText, pageName;
            public int size;
            public bool submitForm;
            public jqTextBox(string name, string type, string defaultText, string pageName, int size, bool submitForm)
            { id = name; this.type = type; this.defaultText = defaultText; this.pageName = pageName; this.size = size; this.submitForm = submitForm; }
            public string Build()
                => $"<input type=\"{(string.IsNullOrEmpty(type) ? "text" : type)}\" id=\"{id}\" name=\"{id}\" size=\"{size}\" value=\"{HttpUtility.HtmlAttributeEncode(defaultText)}\">";
        }

        public partial class jqButton
        {
            public string id, label, pageName;
            public bool submitForm;
            public jqButton(string name, string label, string pageName, bool submitForm) { id = name; this.label = label; this.pageName = pageName; this.submitForm = submitForm; }
            public string Build() => $"<button type=\"{(submitForm ? "submit" : "button")}\" id=\"{id}\" name=\"{id}\">{HttpUtility.HtmlEncode(label)}</button>";
        }
    }
}
