// Stand-in for the HS3 SDK's HomeSeerAPI types: host interfaces, enums, controls, status/graphic pairs and extra data.
using System;
using System.Collections.Generic;
using Scheduler.Classes;

namespace HomeSeerAPI
{
    public partial interface IHSApplication
    {
        /// <summary>
        /// Declares only a part of the HS3 host interface's members, and the real interface has
        /// many more.
        /// </summary>
        double APIVersion { get; }
        string Connect(string plugName, string instance);
        int InterfaceVersion();
        string Version();
        eOSType GetOSType();
        string GetAppPath();
        void WriteLog(string logType, string message);
        void WriteLogEx(string logType, string message, string color);
        string RegisterPage(string link, string plugName, string instance);
        string GetPageHeader(string pageName, string title, string extraMeta, string onLoad, bool excludeNavLinks, bool noHeader,
            bool excludeHeaderLinks = false, bool excludeBody = false, bool excludeTitle = false);
        string GetPageFooter(bool excludeBody = false);
        string GetINISetting(string section, string key, string defaultValue, string fileName = "");
        void SaveINISetting(string section, string key, string value, string fileName = "");
        DeviceClass GetDeviceByRef(int dvRef);
        object GetDeviceEnumerator();
        int NewDeviceRef(string name);
        bool DeleteDevice(int dvRef);
        bool DeviceExistsRef(int dvRef);
        void SaveEventsDevices();
        int DeviceValue(int dvRef);
        double DeviceValueEx(int dvRef);
        void SetDeviceValueByRef(int dvRef, double value, bool trigger);
        string DeviceString(int dvRef);
        void SetDeviceString(int dvRef, string text, bool reset);
        bool DeviceVSP_AddPair(int dvRef, VSVGPairs.VSPair pair);
        bool DeviceVSP_ClearAll(int dvRef, bool trueConfirm);
        bool DeviceVSP_ClearBoth(int dvRef, double value);
        bool DeviceVGP_AddPair(int dvRef, VSVGPairs.VGPair pair);
        bool DeviceVGP_ClearAll(int dvRef, bool trueConfirm);
        CAPI.CAPIControl[] CAPIGetControl(int dvRef);
        CAPI.CAPIControlResponse CAPIControlHandler(CAPI.CAPIControl control);
    }

    public partial interface IAppCallbackAPI
    {
        double APIVersion { get; }
        IPlugInAPI.strTrigActInfo[] GetTriggers(string plugName);
        void TriggerFire(string plugName, IPlugInAPI.strTrigActInfo trigInfo);
        void RegisterLink(WebPageDesc link);
        void RegisterEventCB(Enums.HSEvent evType, string plugName, string instance);
    }

    public enum eOSType { Windows = 0, Linux = 1 }

    public partial class Enums
    {
        public enum eCapabilities { CA_IO = 4, CA_Security = 8, CA_Thermostat = 16, CA_Music = 32, CA_Sourceswitch = 64 }

        [Flags]
        public enum HSEvent
        {
            X10 = 1, LOG = 2, STATUS_ONLY = 4, AUDIO = 8, SPEAKER_CONNECT = 16, CALLER_ID = 32, STRING_CHANGE = 64,
            VALUE_CHANGE = 128, SETUP_CHANGE = 256, CONFIG_CHANGE = 512, STATUS_CHANGE = 1024, GENERIC = 2048,
        }

        public enum ConfigDevicePostReturn { DoneAndSave = 1, DoneAndCancel = 2, DoneAndCancelAndStay = 3, CallbackOnce = 4, CallbackTimer = 5 }

        public enum CAPIControlType
        {
            Not_Specified = 1, Values = 2, Single_Text_from_List = 3, List_Text_from_List = 4, Button = 5, ValuesRange = 6,
            ValuesRangeSlider = 7, TextBox_Number = 8, TextBox_String = 9, Radio_Option = 10, Button_Script = 11, Color_Picker = 12,
        }

        [Flags]
        public enum dvMISC
        {
            NO_LOG = 1, STATUS_ONLY = 2, HIDDEN = 4, SHOW_VALUES = 8, AUTO_VOICE_COMMAND = 16, SET_DOES_NOT_CHANGE_LAST_CHANGE = 32,
            NO_STATUS_TRIGGER = 64, CONTROL_POPUP = 128, STATUSCONTROL_PLUS = 256, SHOW_LOG = 512,
        }
    }

    public enum ePairStatusControl { Status = 1, Control = 2, Both = 3 }

    public enum ePairControlUse
    {
        Not_Specified = 0, _On = 1, _Off = 2, _Dim = 3, _On_Alternate = 4, _DimFan = 5, _HeatSetPoint = 6, _CoolSetPoint = 7,
        _ThermoModeOff = 8, _ThermoModeHeat = 9, _ThermoModeCool = 10, _ThermoModeAuto = 11, _ThermoFanAuto = 12, _ThermoFanOn = 13,
        _DoorLock = 14, _DoorUnLock = 15, _ColorControl = 16,
    }

    public partial class CAPI
    {
        public enum CAPIControlResponse { Indeterminate = 0, All_Success = 1, Some_Failed = 2, All_Failed = 3 }

        [Serializable]
        public partial class CAPIControl
        {
            public int Ref;
            public string Label;
            public double ControlValue;
            public string ControlString;
            public Enums.CAPIControlType ControlType;
            public ePairControlUse ControlUse;
        }
    }

    public partial class VSVGPairs
    {
        public enum VSVGPairType { SingleValue = 1, Range = 2 }

        [Serializable]
        public partial struct Location
        {
            public int Row;
            public int Column;
        }

        [Serializable]
        public partial class VSPair
        {
            public VSPair(ePairStatusControl statusControl) { ControlStatus = statusControl; }
            public ePairStatusControl ControlStatus;
            public VSVGPairType PairType;
            public ePairControlUse ControlUse;
            public Enums.CAPIControlType Render;
            public Location Render_Location;
            public double Value;
            public string Status = "";
            public double RangeStart;
            public double RangeEnd;
            public string RangeStatusPrefix = "";
            public string RangeStatusSuffix = "";

            public bool Holds(double value) => PairType == VSVGPairType.Range ? value >= RangeStart && value <= RangeEnd : value == Value;
            public string StatusText(double value) => PairType == VSVGPairType.Range ? RangeStatusPrefix + value + RangeStatusSuffix : Status;
        }

        [Serializable]
        public partial class VGPair
        {
            public VSVGPairType PairType;
            public double Set_Value;
            public double RangeStart;
            public double RangeEnd;
            public string Graphic = "";
        }
    }

    public partial class PlugExtraData
    {
        [Serializable]
        public partial class clsPlugExtraData
        {
            /// <summary>
            /// Keeps only named entries, while the HS3 class also keeps unnamed ones.
            /// </summary>
            readonly Dictionary<string, object> named = new Dictionary<string, object>();
            public bool AddNamed(string name, object value)
            {
                if (named.ContainsKey(name)) return false;
                named[name] = value;
                return true;
            }
            public bool RemoveNamed(string name) => named.Remove(name);
            public object GetNamed(string name) => named.TryGetValue(name, out var value) ? value : null;
        }
    }

    public partial class DeviceTypeInfo_m
    {
        [Serializable]
        public partial class DeviceTypeInfo
        {
            public int Device_API;
            public int Device_Type;
            public int Device_SubType;
        }
    }

    public partial class WebPageDesc
    {
        public string plugInName;
        public string link;
        public string linktext;
        public string page_title;
    }

    public partial class SearchReturn { }
}
