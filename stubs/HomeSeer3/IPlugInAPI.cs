// Stand-in for HomeSeerAPI.IPlugInAPI, the interface an HS3 plug-in implements for the host.
using System.Collections.Generic;
using System.Collections.Specialized;

namespace HomeSeerAPI
{
    // C# declares no named properties with parameters; each one the plug-ins implement is an indexer
    // named after it, in a base interface of its own (Visual Basic sees a property of that name).
    public partial interface IPlugInAPI_ActionName { [System.Runtime.CompilerServices.IndexerName("ActionName")] string this[int ActionNumber] { get; } }
    public partial interface IPlugInAPI_Condition { [System.Runtime.CompilerServices.IndexerName("Condition")] bool this[IPlugInAPI.strTrigActInfo TrigInfo] { get; set; } }
    public partial interface IPlugInAPI_HasConditions { [System.Runtime.CompilerServices.IndexerName("HasConditions")] bool this[int TriggerNumber] { get; } }
    public partial interface IPlugInAPI_TriggerName { [System.Runtime.CompilerServices.IndexerName("TriggerName")] string this[int TriggerNumber] { get; } }
    public partial interface IPlugInAPI_SubTriggerCount { [System.Runtime.CompilerServices.IndexerName("SubTriggerCount")] int this[int TriggerNumber] { get; } }
    public partial interface IPlugInAPI_SubTriggerName { [System.Runtime.CompilerServices.IndexerName("SubTriggerName")] string this[int TriggerNumber, int SubTriggerNumber] { get; } }
    public partial interface IPlugInAPI_TriggerConfigured { [System.Runtime.CompilerServices.IndexerName("TriggerConfigured")] bool this[IPlugInAPI.strTrigActInfo TrigInfo] { get; } }

    public partial interface IPlugInAPI : IPlugInAPI_ActionName, IPlugInAPI_Condition, IPlugInAPI_HasConditions, IPlugInAPI_TriggerName,
        IPlugInAPI_SubTriggerCount, IPlugInAPI_SubTriggerName, IPlugInAPI_TriggerConfigured
    {
        public enum enumInterfaceStatus { OK = 0, INFO = 1, WARNING = 2, CRITICAL = 3, FATAL = 4 }

        public partial struct strInterfaceStatus
        {
            public enumInterfaceStatus intStatus;
            public string sStatus;
        }

        public partial struct strTrigActInfo
        {
            public int UID;
            public int evRef;
            public int TANumber;
            public int SubTANumber;
            public byte[] DataIn;
        }

        public partial struct strMultiReturn
        {
            public string sResult;
            public byte[] DataOut;
            public strTrigActInfo TrigActInfo;
        }

        public partial struct PollResultInfo
        {
            public double Value;
        }

        string Name { get; }
        bool HSCOMPort { get; }
        int Capabilities();
        int AccessLevel();
        strInterfaceStatus InterfaceStatus();
        bool SupportsMultipleInstances();
        bool SupportsMultipleInstancesSingleEXE();
        string InstanceFriendlyName();
        string InitIO(string port);
        void ShutdownIO();
        bool RaisesGenericCallbacks();
        void SetIOMulti(List<CAPI.CAPIControl> colSend);
        void HSEvent(Enums.HSEvent EventType, object[] parms);
        PollResultInfo PollDevice(int dvref);
        string GenPage(string link);
        string PagePut(string data);
        string GetPagePlugin(string page, string user, int userRights, string queryString);
        string PostBackProc(string page, string data, string user, int userRights);
        object PluginFunction(string proc, object[] parms);
        object PluginPropertyGet(string proc, object[] parms);
        void PluginPropertySet(string proc, object value);
        bool ActionAdvancedMode { get; set; }
        string ActionBuildUI(string sUnique, strTrigActInfo ActInfo);
        bool ActionConfigured(strTrigActInfo ActInfo);
        bool ActionReferencesDevice(strTrigActInfo ActInfo, int dvRef);
        string ActionFormatUI(strTrigActInfo ActInfo);
        strMultiReturn ActionProcessPostUI(NameValueCollection PostData, strTrigActInfo ActInfo);
        int ActionCount();
        bool HandleAction(strTrigActInfo ActInfo);
        bool TriggerTrue(strTrigActInfo TrigInfo);
        bool HasTriggers { get; }
        int TriggerCount { get; }
        string TriggerBuildUI(string sUnique, strTrigActInfo TrigInfo);
        bool TriggerReferencesDevice(strTrigActInfo TrigInfo, int dvRef);
        string TriggerFormatUI(strTrigActInfo TrigInfo);
        strMultiReturn TriggerProcessPostUI(NameValueCollection PostData, strTrigActInfo TrigInfo);
        bool SupportsConfigDevice();
        bool SupportsConfigDeviceAll();
        bool SupportsAddDevice();
        string ConfigDevice(int @ref, string user, int userRights, bool newDevice);
        Enums.ConfigDevicePostReturn ConfigDevicePost(int @ref, string data, string user, int userRights);
        SearchReturn[] Search(string SearchString, bool RegEx);
        void SpeakIn(int device, string txt, bool w, string host);
    }
}
