// Stand-in additions for part 008 (LanvalinHue): the HS3 SDK members and page controls that it calls, with
// their stand-in host side. Partial to the types in the other files of this folder.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using HomeSeerAPI;
using Scheduler.Classes;

namespace HomeSeerAPI
{
    public partial interface IHSApplication
    {
        bool WEBCheckUserRights(int rights);
        DateTime SunriseDt { get; }
        DateTime SunsetDt { get; }
        bool DeviceVSP_ClearAny(int dvRef, double value);
        void SetDeviceLastChange(int dvRef, DateTime when);
        strEventData Event_Info(int evRef);
    }

    public partial interface IAppCallbackAPI
    {
        IPlugInAPI.strTrigActInfo[] TriggerMatches(string plugName, int TANumber, int SubTANumber);
    }

    public partial interface IPlugInAPI
    {
        public partial struct strTrigActInfo { public string Instance; }
    }

    public partial class WebPageDesc { public string plugInInstance; }
}

namespace Scheduler
{
    public partial class clsJQuery
    {
        /// <summary>What every page control of part 008 has beside its own members.</summary>
        public abstract partial class jqControl
        {
            public string id, name, pageName, toolTip = "", style = "", dialogCaption = "";
            public int width, height;
            public bool submitForm, editable = true;
            public void AddStyle(string css) => style += css;
            protected string Attributes() => $" id=\"{id}\" name=\"{name ?? id}\"" + (toolTip != "" ? $" title=\"{HttpUtility.HtmlAttributeEncode(toolTip)}\"" : "")
                + (style != "" || width > 0 ? $" style=\"{(width > 0 ? $"width:{width}px;" : "")}{HttpUtility.HtmlAttributeEncode(style)}\"" : "");
        }

        public partial class jqButton : jqControl { }
        public partial class jqTextBox : jqControl { }
        public partial class jqDropList : jqControl { }
        public partial class jqRadioButton : jqControl { }

        public partial class jqSelector : jqControl
        {
            public string label = "";
            public bool allowAddingMoreSelections, IncludeValues;
            readonly StringBuilder items = new StringBuilder();
            public jqSelector(string name, string pageName, bool submitForm) { id = name; this.pageName = pageName; this.submitForm = submitForm; }
            public void AddItem(string text, string value, bool selected)
                => items.Append($"<option value=\"{HttpUtility.HtmlAttributeEncode(value)}\"{(selected ? " selected" : "")}>{HttpUtility.HtmlEncode(text)}</option>");
            public string Build() => $"<label>{HttpUtility.HtmlEncode(label)}</label><select multiple{Attributes()}>{items}</select>";
        }

        public partial class jqDatePicker : jqControl
        {
            public string label, defaultDate = "", dateFormat = "";
            public int size;
            public bool multipleDates, allowWildcards;
            /// <summary>
            /// The dateSeparator argument is not kept, and Build renders a plain text input that
            /// never reads dateFormat, multipleDates, allowWildcards or size, whereas the SDK's
            /// jqDatePicker emits a jQuery UI date picker script.
            /// </summary>
            public jqDatePicker(string name, string label, string pageName, bool submitForm, string dateSeparator) { id = name; this.label = label; this.pageName = pageName; this.submitForm = submitForm; }
            public string Build() => $"<label>{HttpUtility.HtmlEncode(label)}</label><input type=\"text\"{Attributes()} value=\"{HttpUtility.HtmlAttributeEncode(defaultDate)}\">";
        }

        public partial class jqColorPicker : jqControl
        {
            public int size;
            public string color;
            public jqColorPicker(string name, string pageName, int size, string color) { id = name; this.pageName = pageName; this.size = size; this.color = color; }
            public string Build() => $"<input type=\"color\"{Attributes()} value=\"#{HttpUtility.HtmlAttributeEncode(color)}\">";
        }

        /// <summary>The spinner's size; WebTablesPairsAndPolling.cs has the rest of it.</summary>
        public partial class jqDynSpinner { public int radius; }

        public partial class jqOverlay : jqControl
        {
            public string overlayHTML = "", label;
            public jqOverlay(string name, string pageName, bool submitForm, string label) { id = name; this.pageName = pageName; this.submitForm = submitForm; this.label = label; }
            public string Build() => $"<div{Attributes()}>{overlayHTML}</div>";
        }


        /// <summary>One tab of a jqTabs control.</summary>
        public partial class Tab { public string tabTitle = "", tabDIVID = "", tabContent = ""; }

        public partial class jqTabs : jqControl
        {
            public List<Tab> tabs = new List<Tab>();
            public bool postOnTabClick;
            public jqTabs(string name, string pageName) { id = name; this.pageName = pageName; }
            /// <summary>
            /// Build gives only the tab list and its divs, with no tab script, and postOnTabClick
            /// is never read, whereas the SDK's jqTabs emits a jQuery UI tabs script.
            /// </summary>
            public string Build() => $"<div{Attributes()}><ul>" + string.Concat(tabs.Select(t => $"<li><a href=\"#{t.tabDIVID}\">{HttpUtility.HtmlEncode(t.tabTitle)}</a></li>"))
                + "</ul>" + string.Concat(tabs.Select(t => $"<div id=\"{t.tabDIVID}\">{t.tabContent}</div>")) + "</div>";
        }

        public partial class jqCheckBox { public string name; }

        public partial class jqSlidingTab
        {
            public string name, toolTip = "", style = "";
            public bool debug, callGetOnOpenClose;
            public partial class SlidingTab { public string name = ""; }
        }
    }
}

namespace Scheduler.PageBuilderAndMenu
{
    public partial class clsPageBuilder
    {
        /// <summary>
        /// These flags are only stored, and BuildPage never reads them, whereas the SDK's page
        /// builder adds the scripts a control needs when its flag is set.
        /// </summary>
        public bool UsesJqDatePicker, UsesJqColorPicker, UsesjqBlockUI, UsesjqFileUploader, UsesjqListBox, UsesjqLocalFileSelector, UsesjqMultiSelect, UsesjqTimeSpanPicker;
        public static string SpanStart(string id, string attributes) => $"<span id=\"{id}\" {attributes}>";
        public static string SpanEnd() => "</span>";
    }
}

namespace HomeSeer3.StandIn
{
    public partial class StandInHost
    {
        /// <summary>The host's web user is a local administrator: rights 2 (admin) and 4 (local), not 1 (guest).</summary>
        public bool WEBCheckUserRights(int rights) => (rights & 6) != 0;
        /// <summary>Sunrise and sunset of today as the host's settings fix them: 07:00 and 19:00.</summary>
        public DateTime SunriseDt => DateTime.Today.AddHours(7);
        public DateTime SunsetDt => DateTime.Today.AddHours(19);
        public bool DeviceVSP_ClearAny(int dvRef, double value) => Devices.TryGetValue(dvRef, out var dv) && dv.VSPairs.RemoveAll(p => value == -1 || p.Holds(value)) > 0;
        public void SetDeviceLastChange(int dvRef, DateTime when) => Device(dvRef).Last_Change[this] = when;
        public strEventData Event_Info(int evRef) { lock (gate) return Events.FirstOrDefault(e => e.Event_Ref == evRef); }

        /// <summary>The plug-in's triggers of one kind (a SubTANumber of -1 takes every subtype).</summary>
        public IPlugInAPI.strTrigActInfo[] TriggerMatches(string plugName, int TANumber, int SubTANumber)
            => GetTriggers(plugName).Where(t => t.TANumber == TANumber && (SubTANumber == -1 || t.SubTANumber == SubTANumber)).ToArray();
    }
}
