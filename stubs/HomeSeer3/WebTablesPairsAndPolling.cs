// HS3 SDK additions for part 013 (Z-Wave plug-in): the members it calls, with their stand-in host implementations.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using HomeSeer3.StandIn;
using HomeSeerAPI;
using Scheduler.Classes;

namespace HSCF.Communication.ScsServices.Service
{
    /// <summary>The base of a remoted plug-in object; the stand-in host calls it in the same process.</summary>
    public partial class ScsService { }
}

namespace Scheduler
{
    /// <summary>
    /// HomeSeer's string encryption: AES-256 with a key from the password and salt, written as
    /// "HSENC2" and Base64; Decrypt reads what Encrypt wrote with the same password.
    /// </summary>
    public partial class HSCompWebTable
    {
        const string Prefix = "HSENC2";

        static System.Security.Cryptography.Aes Cipher(string password, string salt, string initVector)
        {
            var aes = System.Security.Cryptography.Aes.Create();
            using (var sha = System.Security.Cryptography.SHA256.Create())
            {
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes((password ?? "") + "\0" + (salt ?? "")));
                aes.IV = sha.ComputeHash(Encoding.UTF8.GetBytes(initVector ?? "")).Take(16).ToArray();
            }
            return aes;
        }

        public static string Encrypt(string data, string password, string salt, string initVector)
        {
            using (var aes = Cipher(password, salt, initVector))
            using (var enc = aes.CreateEncryptor())
            {
                var plain = Encoding.UTF8.GetBytes(data ?? "");
                return Prefix + Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length));
            }
        }

        /// <summary>"" when the text is not one Encrypt wrote with this password.</summary>
        public static string Decrypt(string data, string password, string salt, string initVector)
        {
            if (data == null || !data.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase)) return "";
            try
            {
                using (var aes = Cipher(password, salt, initVector))
                using (var dec = aes.CreateDecryptor())
                {
                    var bytes = Convert.FromBase64String(data.Substring(Prefix.Length));
                    return Encoding.UTF8.GetString(dec.TransformFinalBlock(bytes, 0, bytes.Length));
                }
            }
            catch (Exception e) when (e is FormatException || e is System.Security.Cryptography.CryptographicException) { return ""; }
        }

        public static string Encrypt_Real(string data) => Encrypt(data, "", "", "");
        public static string Decrypt_Real(string data) => Decrypt(data, "", "", "");
    }

    public static partial class Globals
    {
        public static HomeSeerAPI.IHSApplication hs => StandInHost.Current;
    }
}

namespace HomeSeerAPI
{
    /// <summary>Visual Basic sees it as the property DeviceInvalidValue(dvRef) of IHSApplication.</summary>
    public partial interface IHSApplication_DeviceInvalidValue { [System.Runtime.CompilerServices.IndexerName("DeviceInvalidValue")] bool this[int dvRef] { get; set; } }

    public partial interface IHSApplication : IHSApplication_DeviceInvalidValue
    {
        string DeviceName(int dvRef);
        int DeviceCount { get; }
        bool DeviceNoLog(int dvRef);
        int GetDeviceParentRefByRef(int dvRef);
        string GetNextVirtualCode();
        bool DeviceVSP_ClearControl(int dvRef, double value);
        bool DeviceVSP_ClearStatus(int dvRef, double value);
        int DeviceVSP_CountAll(int dvRef);
        int DeviceVSP_CountControl(int dvRef);
        int DeviceVSP_CountStatus(int dvRef);
        VSVGPairs.VSPair DeviceVSP_Get(int dvRef, double value, ePairStatusControl statusControl);
        string DeviceVSP_GetStatus(int dvRef, double value, ePairStatusControl statusControl);
        bool DeviceVSP_ChangePair(int dvRef, VSVGPairs.VSPair pair, ePairStatusControl statusControl);
        VSVGPairs.VGPair DeviceVGP_Get(int dvRef, double value);
        bool DeviceVGP_Clear(int dvRef, double value);
        CAPI.CAPIControl CAPIGetSingleControl(int dvRef, bool singleRangeEntry, string label, bool exactCase, bool contains);
        /// <summary>The section's key=value lines, separated by a null character.</summary>
        string GetINISection(string section, string fileName);
        void ClearINISection(string section, string fileName);
        string GetURL(string host, string page, bool strip, int port, bool ssl);
        void RegisterHelpLink(WebPageDesc link);
        bool Energy_AddData(int dvRef, EnergyAPIModule.EnergyData data);
        bool Energy_SetEnergyDevice(int dvRef, EnergyAPIModule.enumEnergyDevice kind);
        string EventName(int evRef);
        bool EventNoLog(int evRef);
        int NewEventGetRef(string name, string group, string trigger);
        string AddDeviceActionToEvent(int evRef, CAPI.CAPIControl control);
        void DeleteAfterTrigger_Set(int evRef);
        void EventSetTimeTrigger(int evRef, DateTime time);
    }

    public partial interface IAppCallbackAPI
    {
        IPlugInAPI.strTrigActInfo[] GetActions(string plugName);
        string UpdatePlugAction(string plugName, int evRef, IPlugInAPI.strTrigActInfo actInfo);
        SortedList GetLocationsList();
        SortedList GetLocations2List();
        void UnRegisterAllLinks(string plugName);
        void ConfigDivToUpdateAdd(string divId, string html);
    }

    public partial interface IPlugInAPI
    {
        public enum enumPollResult
        {
            Unknown = 0, OK = 1, Complete = 2, Complete_Polling_Later_Waiting = 3, No_Update = 4, Device_not_found = 5, Device_Asleep = 6,
            Comm_Failure = 7, Error_Occurred = 8, Error_No_Support = 9, Error_Report_Status = 10, Not_implemented = 11,
        }

        public partial struct PollResultInfo
        {
            public enumPollResult Result;
        }
    }

    public partial class VSVGPairs
    {
        public partial struct Location
        {
            public int ColumnSpan;
        }

        public partial class VSPair
        {
            public bool IncludeValues = true;
            public bool HasAdditionalData;
            public bool HasScale;
            public bool ZeroPadding;
            public double ValueOffset;
            public int RangeStatusDecimals;
            public double RangeStatusDivisor;

            /// <summary>The place in a status text where additional display data item n goes.</summary>
            public static string AddDataReplace(int n) => "@%" + n + "@";

            /// <summary>The status text of a value of this range pair: offset, divisor, decimals, prefix and suffix, scale and additional data filled in.</summary>
            public string GetRangePairString(double value, string scaleText, string[] additionalData)
            {
                var v = value + ValueOffset;
                if (RangeStatusDivisor != 0) v /= RangeStatusDivisor;
                var text = RangeStatusPrefix + v.ToString("F" + RangeStatusDecimals) + RangeStatusSuffix;
                if (HasScale) text = text.Replace("@S@", scaleText ?? "");
                if (HasAdditionalData && additionalData != null)
                    for (var i = 0; i < additionalData.Length; i++) text = text.Replace(AddDataReplace(i), additionalData[i]);
                return text;
            }
        }

        public partial class VGPair
        {
            public double Value { get => Set_Value; set => Set_Value = value; }
        }
    }

    public partial class PlugExtraData
    {
        public partial class clsPlugExtraData
        {
            public int NamedCount() => named.Count;
            public string[] GetNamedKeys() => named.Keys.ToArray();
        }
    }

    public partial class DeviceTypeInfo_m
    {
        public partial class DeviceTypeInfo
        {
            public enum eDeviceType_Thermostat
            {
                Operating_State = 1, Temperature = 2, Mode_Set = 3, Fan_Mode_Set = 4, Fan_Status = 5, Setpoint = 6, Runtime = 7, Setback = 8,
            }
            public eDeviceAPI Device_API_Description => (eDeviceAPI)Device_API;
            public string Device_SubType_Description = "";
        }
    }

    public partial class WebPageDesc
    {
        public string PluginID = "";
        public bool IsJUI;
        public int JUIPageType;
    }

    /// <summary>Energy readings a plug-in hands to HomeSeer's energy store.</summary>
    public partial class EnergyAPIModule
    {
        public enum enumEnergyDirection { Consumed = 1, Produced = 2 }
        public enum enumEnergyDevice { Not_Set = 0, Consumer = 1, Producer = 2, Both = 3 }

        [Serializable]
        public partial class EnergyData
        {
            public enumEnergyDirection Direction;
            public int dvRef;
            public double Amount;
            public DateTime Amount_Start;
            public DateTime Amount_End;
            public double Rate;
            public EnergyData(enumEnergyDirection direction) { Direction = direction; }
        }
    }
}

namespace Scheduler.Classes
{
    public partial class DeviceClass
    {
        public HSProperty<string> ImageLarge { get; } = new HSProperty<string>("");
        public HSProperty<string> ScaleText { get; } = new HSProperty<string>("");
        public HSProperty<string[]> AdditionalDisplayData { get; } = new HSProperty<string[]>();
        public void set_Image(object hs, string path) => Image[hs] = path;
        public void set_ImageLarge(object hs, string path) => ImageLarge[hs] = path;
        public int[] get_AssociatedDevices(object hs) => AssociatedDevices[hs];
        public int AssociatedDevices_Count(object hs) => AssociatedDevices[hs].Length;
        public void AssociatedDevice_Add(object hs, int dvRef) { if (!AssociatedDevices[hs].Contains(dvRef)) AssociatedDevices[hs] = AssociatedDevices[hs].Concat(new[] { dvRef }).ToArray(); }
        public void AssociatedDevice_ClearAll(object hs) => AssociatedDevices[hs] = new int[0];
    }
}

namespace Scheduler
{
    public partial class clsJQuery
    {
        /// <summary>A dialog box (hidden until the page opens it) with its content, title and button.</summary>
        public static string AddDialog(string id, string html, int height, bool modal, string pageName, string extra, string title, string buttonText,
            int width = -1, int height2 = -1, bool resizable = false, bool closeOnEscape = true, bool draggable = true)
            => $"<div id=\"{id}\" title=\"{HttpUtility.HtmlAttributeEncode(title)}\" data-button=\"{HttpUtility.HtmlAttributeEncode(buttonText)}\" style=\"display:none\">{html}</div>";

        public static partial class jqBlockUI
        {
            public static string functionDisplayMessage(string message) => $"$.blockUI({{ message: '{HttpUtility.JavaScriptStringEncode(message)}' }});";
        }

        public partial class jqButton
        {
            public string imagePathPressed = "", style = "", url = "", hyperlink = "", functionToCallOnClick = "";
            public bool enabled = true, includeClickFunction;
        }

        public partial class jqDropList
        {
            public string label = "", toolTip = "", style = "";
            public bool enabled = true;
            public List<string> items = new List<string>();
        }

        public partial class jqTextBox
        {
            public string label = "", toolTip = "";
            public bool enabled = true, editable = true;
        }

        public partial class jqCheckBox
        {
            public string toolTip = "";
            public bool enabled = true;
        }

        public partial class jqRadioButton
        {
            public string id, pageName, toolTip = "", @checked = "";
            public bool submitForm, buttonset;
            /// <summary>Label, then value, of each choice; the one whose label or value is @checked is selected.</summary>
            public System.Collections.Specialized.NameValueCollection values = new System.Collections.Specialized.NameValueCollection();
            public jqRadioButton(string name, string pageName, bool submitForm) { id = name; this.pageName = pageName; this.submitForm = submitForm; }
            public string Build() => string.Concat(values.AllKeys.Select(k =>
                $"<label><input type=\"radio\" name=\"{id}\" value=\"{HttpUtility.HtmlAttributeEncode(values[k])}\"{(k == @checked || values[k] == @checked ? " checked" : "")}>{HttpUtility.HtmlEncode(k)}</label>"));
        }

        public partial class jqSlidingTab
        {
            public bool initiallyOpen, enabled = true;
            public jqSlidingTab(string name, string pageName) : this(name, pageName, false) { }

            public partial class SlidingTab
            {
                public string tabContent { get => content.ToString(); set { content.Clear(); content.Append(value); } }
            }
        }

        /// <summary>A sliding tab's tab, under the name Visual Basic callers give its type (tabContent).</summary>
        public partial class TabContent
        {
            readonly jqSlidingTab.SlidingTab tab;
            TabContent(jqSlidingTab.SlidingTab tab) { this.tab = tab; }
            public jqSlidingTab.TabName tabName => tab.tabName;
            public string tabContent { get => tab.tabContent; set => tab.tabContent = value; }
            public static implicit operator TabContent(jqSlidingTab.SlidingTab tab) => new TabContent(tab);
        }

        public partial class jqScrollingRegion
        {
            public string id, content = "";
            public jqScrollingRegion(string name) { id = name; }
            public string Build() => $"<div id=\"{id}\" style=\"overflow:auto\">{content}</div>";
        }

        public partial class jqToolTip
        {
            public string text;
            public jqToolTip(string text) { this.text = text; }
            public string build() => $"<span title=\"{HttpUtility.HtmlAttributeEncode(text)}\">(?)</span>";
        }

        public partial class jqTimeSpanPicker
        {
            public string id, label, pageName, toolTip = "";
            public bool submitForm, showDays, showSeconds = true;
            public TimeSpan defaultTimeSpan;
            public jqTimeSpanPicker(string name, string label, string pageName, bool submitForm) { id = name; this.label = label; this.pageName = pageName; this.submitForm = submitForm; }
            /// <summary>
            /// In this stub the picker is a plain text box showing defaultTimeSpan in TimeSpan's
            /// own format; showDays, showSeconds, toolTip and submitForm are ignored. HomeSeer's
            /// picker builds a jQuery widget with separate day, hour, minute and second fields.
            /// </summary>
            public string Build() => $"{HttpUtility.HtmlEncode(label)} <input type=\"text\" id=\"{id}\" name=\"{id}\" value=\"{defaultTimeSpan}\">";
        }

        public partial class jqTimePicker
        {
            public string id, label, pageName, defaultValue = "";
            public bool submitForm, ampm, editable = true, showSeconds;
            public jqTimePicker(string name, string label, string pageName, bool submitForm) { id = name; this.label = label; this.pageName = pageName; this.submitForm = submitForm; }
            public string Build() => $"{HttpUtility.HtmlEncode(label)} <input type=\"time\" id=\"{id}\" name=\"{id}\" value=\"{defaultValue}\">";
        }

        public partial class jqDynSpinner
        {
            public string id, style = "";
            public int left, top;
            public jqDynSpinner(string name) { id = name; }
            public string Build() => $"<span id=\"{id}\"></span>";
        }

        public partial class jqSpinner
        {
            public string id, message;
            public jqSpinner(string name, string message) { id = name; this.message = message; }
            public string Build() => $"<span id=\"{id}\">{HttpUtility.HtmlEncode(message)}</span>";
        }

        public partial class jqFileUploader
        {
            public string id, pageName, label = "", toolTip = "", acceptFiles = "";
            public System.Collections.Specialized.NameValueCollection values = new System.Collections.Specialized.NameValueCollection();
            readonly List<string> extensions = new List<string>();
            public jqFileUploader(string name, string pageName) { id = name; this.pageName = pageName; }
            public void AddExtension(string pattern) => extensions.Add(pattern);
            /// <summary>
            /// In this stub the patterns from AddExtension, the label, the tool tip and the values
            /// are all ignored, leaving a bare file input; HomeSeer's uploader builds a jQuery
            /// upload widget that limits the files it accepts to those patterns.
            /// </summary>
            public string Build() => $"<input type=\"file\" id=\"{id}\" name=\"{id}\">";
        }
    }
}

namespace Scheduler.PageBuilderAndMenu
{
    public partial class clsPageBuilder
    {
        public enum HTML_Align { NotSet = 0, LEFT = 1, CENTER = 2, RIGHT = 3 }
        public enum HTML_VertAlign { NotSet = 0, Top = 1, Middle = 2, Bottom = 3 }
        public enum HTML_TableAlign { NotSet = 0, Left = 1, Center = 2, Right = 3 }

        /// <summary>Element id, then what the browser does with it (for example "setcss=visibility=visible"), sent with the postback answer.</summary>
        public System.Collections.Specialized.NameValueCollection propertySet = new System.Collections.Specialized.NameValueCollection();
        public string PageUserName = "";
        public bool UsesJqAll, UsesJqTabs, UsesJqTimePicker, UsesjqCheckBox, UsesjqDynSpinner, UsesjqScrollingRegion;

        /// <summary>A script that posts data to the page every RefreshIntervalMilliSeconds.</summary>
        public string AddAjaxHandlerPost(string data, string pageName)
            => $"<script>setInterval(function(){{$.post('/{pageName}','{HttpUtility.JavaScriptStringEncode(data)}');}},{(RefreshIntervalMilliSeconds > 0 ? RefreshIntervalMilliSeconds : 1000)});</script>";

        static string Attr(string name, string value) => string.IsNullOrEmpty(value) ? "" : $" {name}=\"{value}\"";
        static string Align(object a) => Convert.ToInt32(a) == 0 ? "" : $" align=\"{a.ToString().ToLower()}\"";
        static string VAlign(HTML_VertAlign v) => v == HTML_VertAlign.NotSet ? "" : $" valign=\"{v.ToString().ToLower()}\"";

        /// <summary>A table start; -1 leaves a number out.</summary>
        public static string HTML_StartTable(int border, int cellPadding = -1, int widthPercent = -1, string id = "", string cssClass = "",
            HTML_TableAlign align = HTML_TableAlign.NotSet, int widthPx = -1, int heightPx = -1)
            => $"<table border=\"{border}\"{(cellPadding >= 0 ? $" cellpadding=\"{cellPadding}\"" : "")}{(widthPercent >= 0 ? $" width=\"{widthPercent}%\"" : widthPx >= 0 ? $" width=\"{widthPx}\"" : "")}"
               + $"{(heightPx >= 0 ? $" height=\"{heightPx}\"" : "")}{Attr("id", id)}{Attr("class", cssClass)}{Align(align)}>";
        public static string HTML_StartRow(string cssClass = "", string style = "", HTML_Align align = HTML_Align.NotSet, string id = "", HTML_VertAlign vAlign = HTML_VertAlign.NotSet)
            => $"<tr{Attr("class", cssClass)}{Attr("style", style)}{Align(align)}{Attr("id", id)}{VAlign(vAlign)}>";
        public static string HTML_StartCell(string cssClass = "", int colSpan = 1, HTML_Align align = HTML_Align.NotSet, bool noWrap = false, int rowSpan = 0,
            string style = "", HTML_VertAlign vAlign = HTML_VertAlign.NotSet, int widthPercent = 0)
            => $"<td{Attr("class", cssClass)} colspan=\"{colSpan}\"{Align(align)}{(noWrap ? " nowrap" : "")}{(rowSpan > 0 ? $" rowspan=\"{rowSpan}\"" : "")}"
               + $"{Attr("style", style)}{VAlign(vAlign)}{(widthPercent > 0 ? $" width=\"{widthPercent}%\"" : "")}>";
        public static string HTML_Font(string color, string style) => $"<font{Attr("color", color)}{Attr("style", style)}>";
        public static string FormStart(string name, string id, string method, string extra = "")
            => $"<form name=\"{name}\" id=\"{id}\" method=\"{method}\"{(string.IsNullOrEmpty(extra) ? "" : " " + extra)}>";
        public static string FormEnd() => "</form>";
        public static string AddHidden(string name, string value)
            => $"<input type=\"hidden\" id=\"{name}\" name=\"{name}\" value=\"{HttpUtility.HtmlAttributeEncode(value ?? "")}\">";

    }
}

namespace HomeSeer3.StandIn
{
    public partial class StandInHost
    {

        public string DeviceName(int dvRef) => Devices.TryGetValue(dvRef, out var dv) ? dv.Name[this] : "";
        public int DeviceCount => Devices.Count;
        readonly HashSet<int> invalidValue = new HashSet<int>();
        public bool this[int dvRef]
        {
            get { lock (gate) return invalidValue.Contains(dvRef); }
            set { lock (gate) { if (value) invalidValue.Add(dvRef); else invalidValue.Remove(dvRef); } }
        }
        public bool DeviceNoLog(int dvRef) => Device(dvRef).MISC_Check(this, Enums.dvMISC.NO_LOG);
        public int GetDeviceParentRefByRef(int dvRef)
            => Devices.Values.Where(d => d.Relationship[this] == Enums.eRelationship.Parent_Root && d.AssociatedDevices[this].Contains(dvRef)).Select(d => d.Ref[this]).FirstOrDefault();
        public string GetNextVirtualCode() => "Z" + (Devices.Count + 1);

        public bool DeviceVSP_ClearControl(int dvRef, double value) => Device(dvRef).VSPairs.RemoveAll(p => p.ControlStatus == ePairStatusControl.Control && p.Holds(value)) > 0;
        public bool DeviceVSP_ClearStatus(int dvRef, double value) => Device(dvRef).VSPairs.RemoveAll(p => p.ControlStatus == ePairStatusControl.Status && p.Holds(value)) > 0;
        public int DeviceVSP_CountAll(int dvRef) => Device(dvRef).VSPairs.Count;
        public int DeviceVSP_CountControl(int dvRef) => Device(dvRef).VSPairs.Count(p => p.ControlStatus != ePairStatusControl.Status);
        public int DeviceVSP_CountStatus(int dvRef) => Device(dvRef).VSPairs.Count(p => p.ControlStatus != ePairStatusControl.Control);
        /// <summary>A value of -1 takes any pair when no pair holds it; a ref without a device has none.</summary>
        public VSVGPairs.VSPair DeviceVSP_Get(int dvRef, double value, ePairStatusControl statusControl)
        {
            if (!Devices.TryGetValue(dvRef, out var dv)) return null;
            var pairs = dv.VSPairs.Where(p => p.ControlStatus == statusControl || p.ControlStatus == ePairStatusControl.Both).ToList();
            return pairs.FirstOrDefault(p => p.Holds(value)) ?? (value == -1 ? pairs.FirstOrDefault() : null);
        }
        public string DeviceVSP_GetStatus(int dvRef, double value, ePairStatusControl statusControl) => DeviceVSP_Get(dvRef, value, statusControl)?.StatusText(value) ?? "";
        public bool DeviceVSP_ChangePair(int dvRef, VSVGPairs.VSPair pair, ePairStatusControl statusControl)
        {
            var pairs = Device(dvRef).VSPairs;
            var at = pairs.FindIndex(p => p.ControlStatus == statusControl && p.PairType == pair.PairType && (p.Holds(pair.Value) || p.Holds(pair.RangeStart)));
            if (at < 0) return false;
            pairs[at] = pair;
            return true;
        }
        public VSVGPairs.VGPair DeviceVGP_Get(int dvRef, double value)
            => Device(dvRef).VGPairs.FirstOrDefault(p => p.PairType == VSVGPairs.VSVGPairType.Range ? value >= p.RangeStart && value <= p.RangeEnd : p.Set_Value == value);
        public bool DeviceVGP_Clear(int dvRef, double value) => Device(dvRef).VGPairs.Remove(DeviceVGP_Get(dvRef, value));

        public CAPI.CAPIControl CAPIGetSingleControl(int dvRef, bool singleRangeEntry, string label, bool exactCase, bool contains)
            => CAPIGetControlEx(dvRef, singleRangeEntry).FirstOrDefault(c => contains
                ? (c.Label ?? "").IndexOf(label, exactCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase) >= 0
                : string.Equals(c.Label, label, exactCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase));

        public string GetINISection(string section, string fileName) => string.Join("\0", GetINISectionEx(section, fileName));

        public void ClearINISection(string section, string fileName)
        {
            lock (gate)
            {
                var lines = IniLines(fileName);
                var start = lines.FindIndex(l => l.Trim().Equals($"[{section}]", StringComparison.OrdinalIgnoreCase));
                if (start < 0) return;
                var end = start + 1;
                while (end < lines.Count && !lines[end].TrimStart().StartsWith("[")) end++;
                lines.RemoveRange(start + 1, end - start - 1);
                System.IO.File.WriteAllLines(IniPath(fileName), lines);
            }
        }

        /// <summary>Fetches a page from this machine only; any other host answers "" (the stand-in sends nothing off the machine).</summary>
        public string GetURL(string host, string page, bool strip, int port, bool ssl)
        {
            // The strip argument is ignored in this stub, so the page comes back unchanged;
            // HomeSeer removes the HTML tags from the page when strip is true.
            if (host != "127.0.0.1" && host != "localhost") return "";
            try { using (var web = new WebClient()) return web.DownloadString($"{(ssl ? "https" : "http")}://{host}:{port}{page}"); }
            catch (WebException) { return ""; }
        }

        /// <summary>
        /// The link is dropped in this stub; HomeSeer adds it to its help menu.
        /// </summary>
        public void RegisterHelpLink(WebPageDesc link) { }
        /// <summary>
        /// Nothing is removed in this stub, and RegisterLink keeps no list of links to remove;
        /// HomeSeer takes away every link that the plug-in registered.
        /// </summary>
        public void UnRegisterAllLinks(string plugName) { }
        /// <summary>
        /// The html goes nowhere in this stub; HomeSeer sends it to the browser to replace the
        /// content of the div with that id on the device configuration page.
        /// </summary>
        public void ConfigDivToUpdateAdd(string divId, string html) { }

        /// <summary>
        /// In this stub the reading is only printed, and a later query gets nothing back from it;
        /// HomeSeer keeps the reading in its energy store. A missing device or null data still
        /// gives false.
        /// </summary>
        public bool Energy_AddData(int dvRef, EnergyAPIModule.EnergyData data)
        {
            if (!Devices.ContainsKey(dvRef) || data == null) return false;
            Console.WriteLine($"Host: energy {data.Direction} {data.Amount} for device {dvRef}");
            return true;
        }
        /// <summary>
        /// In this stub nothing is recorded: the result only says whether the device exists.
        /// HomeSeer marks the device as a consumer, producer or both.
        /// </summary>
        public bool Energy_SetEnergyDevice(int dvRef, EnergyAPIModule.enumEnergyDevice kind) => Devices.ContainsKey(dvRef);

        public string EventName(int evRef) { lock (gate) return Events.FirstOrDefault(e => e.Event_Ref == evRef).Event_Name ?? ""; }
        /// <summary>
        /// In this stub every event reads as logged, so the answer is always false; HomeSeer
        /// returns the event's own no-log setting.
        /// </summary>
        public bool EventNoLog(int evRef) => false;
        public int NewEventGetRef(string name, string group, string trigger) => AddEvent(group, name);
        /// <summary>
        /// In this stub no action is added; the only check is that the event exists, and then ""
        /// comes back. HomeSeer adds an action to the event that controls the device.
        /// </summary>
        public string AddDeviceActionToEvent(int evRef, CAPI.CAPIControl control) => Events.Any(e => e.Event_Ref == evRef) ? "" : "No such event";
        /// <summary>
        /// In this stub the event is not marked; HomeSeer deletes an event marked this way after
        /// its trigger has fired.
        /// </summary>
        public void DeleteAfterTrigger_Set(int evRef) { }
        /// <summary>
        /// In this stub the time is ignored and the event gets no trigger; HomeSeer gives the event
        /// a trigger that fires at that time.
        /// </summary>
        public void EventSetTimeTrigger(int evRef, DateTime time) { }

        /// <summary>
        /// In this stub the list is always empty, even after the action command has run; HomeSeer
        /// returns the plug-in's actions that its events use.
        /// </summary>
        public IPlugInAPI.strTrigActInfo[] GetActions(string plugName) => new IPlugInAPI.strTrigActInfo[0];
        /// <summary>
        /// In this stub nothing is stored and "" is returned, so the plug-in's changed action data
        /// is lost; HomeSeer saves the data into that event's action.
        /// </summary>
        public string UpdatePlugAction(string plugName, int evRef, IPlugInAPI.strTrigActInfo actInfo) => "";
        public SortedList GetLocationsList() => new SortedList(Devices.Values.Select(d => d.Location[this]).Where(l => l != "").Distinct().ToDictionary(l => l, l => (object)l));
        public SortedList GetLocations2List() => new SortedList(Devices.Values.Select(d => d.Location2[this]).Where(l => l != "").Distinct().ToDictionary(l => l, l => (object)l));
    }
}
