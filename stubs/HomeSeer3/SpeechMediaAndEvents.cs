// Stand-in HS3 SDK and host additions for part 007 (HSTouch Server): users, events, scripts, speech clients and the media API.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using HomeSeer3.StandIn;
using HomeSeerAPI;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints;
using Scheduler.Classes;

namespace HomeSeerAPI
{
    public partial interface IHSApplication
    {
        bool AppStarting { get; }
        string LANIP();
        string WANIP();
        int WebServerPort { get; }
        bool WEBValidateUser(string user, string password);
        /// <summary>HomeSeer's users as "name|rights", comma-separated.</summary>
        string GetUsers();
        string[] GetPluginsList();
        object PluginFunction(string plugName, string plugInstance, string procName, object[] parms);
        string[] GetINISectionEx(string section, string fileName);
        CAPI.CAPIControl[] CAPIGetControlEx(int dvRef, bool singleRangeEntry);
        CAPI.CAPIStatus CAPIGetStatus(int dvRef);
        strEventData[] Event_Info_All();
        int TriggerEventByRef(int evRef);
        object RunScript(string scriptName, bool wait, bool singleInstance);
        object RunScriptFunc(string scriptName, string functionName, object param, bool wait, bool singleInstance);
        Image Energy_GetGraph(int id, int dvRefs, int graphType, int days, string graphFormat);
        SortedList<int, string> Energy_GetGraphDataIDs();
        SortedList<int, string> Energy_GetEnergyRefs(bool includeAll);
    }

    /// <summary>The speech host that a speaker client registers with.</summary>
    public partial interface ISpeechAPI
    {
        string version();
        string Connect(string host, string instance, string ips, string user, string pass);
        string RecognizeRaw(string phrase, string host, string instance);
    }

    public enum media_operation_values { }

    /// <summary>What HomeSeer calls on a speaker client.</summary>
    public partial interface IFromSpeaker
    {
        bool Disconnect();
        int GetListenMode();
        bool GetListenStatus();
        bool GetMuteStatus();
        short GetPauseStatus();
        string GetVoiceName();
        int GetVolume();
        bool IsBusy();
        string MEDIAFunction(media_operation_values operation, string p);
        int MEDIAPlay(string filename, int fsize);
        void MuteAudio();
        void PauseAudio();
        void PlayWaveFile(string fname, int fsize);
        int SendMessage(string message, bool showballoon);
        int SetListenMode(int mode);
        void SetSpeaker(string speaker_name);
        int SetSpeakingSpeed(int speed);
        short SetVoice(string voice);
        void SetVolume(int vol);
        void SetVRState(string state);
        void SpeakText(string speaktxt, bool wait);
        void SpeakToFile(string txt, string fname, string voice = "");
        void StartListen();
        void StopListen();
        void StopSpeaking();
        void UnMuteAudio();
        void UnPauseAudio();
        void VRChanged();
    }

    public enum eQRDataType { Genre = 1, Artist = 2, Album = 3, Media_Track = 4, Playlist = 5 }
    public enum eLib_Media_Type { MUSIC_TRACK = 1 }
    public enum eVolumeDirection { UP_REL = 1, DOWN_REL = 2, SET_REL = 3 }
    public enum mute_modes { MUTE_OFF = 0, MUTE_ON = 1 }
    public enum shuffle_modes { SHUFFLE_OFF = 0, SHUFFLE_ON = 1 }
    public enum repeat_modes { }

    [Serializable] public partial class Lib_Entry_Key { public string Title = "", sKey = ""; public int iKey; }
    [Serializable] public partial class Lib_Entry { public Lib_Entry_Key Key = new Lib_Entry_Key(); public string Title = "", Album = "", Artist = "", Cover_path = ""; public int LengthSeconds; }
    [Serializable] public partial class Playlist_Entry { public int Playlist_Key; public string Playlist_Name = ""; }
    [Serializable] public partial class Play_Match_Info { public string L1_Genre = "", L2_Artist = "", L3_Album = "", L4_Title = "", Playlist = ""; public eLib_Media_Type Lib_Media_Type; }
    [Serializable] public partial class Query_Data { public string[] Data; public eQRDataType DataType; }
    [Serializable] public partial class Query_Object { public Query_Data[] QueryData; public eQRDataType[] ResponseData; }
    [Serializable] public partial class Response_Data { public string Title = ""; public object Key; }
    [Serializable] public partial class Response_Object { public Response_Data[] Data; }

    /// <summary>A music plug-in's player and library, reached through HomeSeer.</summary>
    public partial interface IMediaAPI_HS
    {
        void SetPlugin(string name, string instance);
        Response_Object GetMatch(Query_Object query);
        void Play();
        void Play(Lib_Entry_Key entry);
        void PlayMatch(Play_Match_Info match);
        void Pause();
        void Halt();
        void SkipTracks(int count);
        void SkipToTrack(string name);
        void AdjustVolume(int amount, eVolumeDirection direction);
        void Mute(mute_modes mode);
        mute_modes Muted { get; }
        void Shuffle(shuffle_modes mode);
        shuffle_modes Shuffled { get; }
        void Repeat(repeat_modes mode);
        repeat_modes Repeating { get; }
        int Volume { get; }
        int PlayerPosition { get; }
        int State { get; }
        Lib_Entry_Key CurrentlyPlaying();
        Lib_Entry_Key[] CurrentPlayList();
        Lib_Entry LibGetEntry(Lib_Entry_Key key);
        Lib_Entry_Key[] LibGetTracks(string artist, string album, string genre, int libType);
        string[] LibGetAlbums(string artist, string genre, int libType);
        string[] LibGetArtists(string album, string genre, int libType);
        string[] LibGetGenres(int libType);
        Playlist_Entry[] LibGetPlaylists(int libType);
        Lib_Entry[] LibGetPlaylistTracks(Playlist_Entry playlist);
        void Playlist_Add_Matched_Tracks(Playlist_Entry playlist, Play_Match_Info match);
    }

    [Serializable] public partial class Pair { public string Name = "", Value = ""; }

    [Serializable]
    public partial struct strEventData
    {
        public int Event_Ref;
        public string Event_Name, GroupName;
        public DateTime Last_Triggered;
    }

    public partial class CAPI
    {
        [Serializable]
        public partial class CAPIStatus
        {
            public string Status = "", ImageFile = "";
            public double Value;
        }

        public partial class CAPIControl
        {
            public clsValueRange Range;
            public CAPIControl() { }
            public CAPIControl(int dvRef) { Ref = dvRef; }

            [Serializable]
            public partial class clsValueRange
            {
                public double RangeStart, RangeEnd;
            }
        }
    }

    public partial class DeviceTypeInfo_m
    {
        public partial class DeviceTypeInfo
        {
            public enum eDeviceAPI { No_API = 0, Plug_In = 4, Thermostat = 16, Media = 32, Security = 8, Energy = 64 }
            public enum eDeviceType_Energy { Watts = 1, Amps = 2, Volts = 3, KWH = 4 }
        }
    }
}

namespace Scheduler.Classes
{
    public partial class DeviceClass
    {
        public double devValue(object hs) => Value;
    }

    public partial class clsDeviceEnumeration
    {
        public List<DeviceClass> LocalCopy => devices;
    }
}

namespace HSCF.Communication.ScsServices.Service
{
    /// <summary>The base of an object that serves calls over HSCF.</summary>
    public abstract partial class ScsService { }
}

namespace HSCF.Communication.ScsServices.Client
{
    public static partial class ScsServiceClientBuilder
    {
        /// <summary>A speaker client's connection reaches the stand-in host's speech side.</summary>
        public static IScsServiceClient<T> CreateClient<T>(ScsEndPoint endpoint, IFromSpeaker speaker) where T : class
            => new StandInSpeakerClient<T>(speaker);
    }

    public partial class StandInSpeakerClient<T> : IScsServiceClient<T> where T : class
    {
        readonly IFromSpeaker speaker;
        public StandInSpeakerClient(IFromSpeaker speaker) { this.speaker = speaker; }
        public T ServiceProxy { get; private set; }
        public CommunicationStates CommunicationState => ServiceProxy != null ? CommunicationStates.Connected : CommunicationStates.Disconnected;
        public event EventHandler Connected;
        public event EventHandler Disconnected;

        /// <summary>
        /// No connection is made: the speaker joins the host's Speakers list, and the host object
        /// itself becomes the proxy. An HSCF client, by contrast, connects over TCP to the endpoint
        /// that CreateClient was given, and this stub ignores that endpoint.
        /// </summary>
        public void Connect()
        {
            StandInHost.Current.Speakers.Add(speaker);
            ServiceProxy = (T)(object)StandInHost.Current;
            Connected?.Invoke(this, EventArgs.Empty);
        }

        public void Disconnect()
        {
            StandInHost.Current.Speakers.Remove(speaker);
            ServiceProxy = null;
            Disconnected?.Invoke(this, EventArgs.Empty);
        }

        public void Dispose() => Disconnect();
    }
}

namespace HomeSeer3.StandIn
{
    public partial class StandInHost : ISpeechAPI
    {
        /// <summary>Users in Config/settings.ini [Users] as name=password|rights (rights 1 guest, 2 admin, 4 local, 8 normal).</summary>
        public bool WEBValidateUser(string user, string password)
            => GetINISetting("Users", user ?? "", "") is var entry && entry.Contains("|") && entry.Substring(0, entry.LastIndexOf('|')) == password;

        public string GetUsers()
            => string.Join(",", IniLines("").SkipWhile(l => !l.Trim().Equals("[Users]", StringComparison.OrdinalIgnoreCase)).Skip(1)
                .TakeWhile(l => !l.TrimStart().StartsWith("[")).Where(l => l.Contains("=") && l.Contains("|"))
                .Select(l => l.Substring(0, l.IndexOf('=')).Trim() + "|" + l.Substring(l.LastIndexOf('|') + 1).Trim()));

        /// <summary>
        /// This is always false, whereas HomeSeer reports true while it is still starting up.
        /// </summary>
        public bool AppStarting => false;
        /// <summary>
        /// Both addresses are a fixed loopback text, whereas HomeSeer returns the machine's actual
        /// LAN and WAN addresses.
        /// </summary>
        public string LANIP() => "127.0.0.1 (lo)";
        public string WANIP() => "127.0.0.1 (lo)";
        public int WebServerPort => int.TryParse(GetINISetting("Settings", "gWebSvrPort", "80"), out var port) ? port : 80;

        /// <summary>The plug-ins connected to this host: the one plug-in.</summary>
        public string[] GetPluginsList() => new[] { Instance == "" ? PluginName : PluginName + ":" + Instance };

        /// <summary>
        /// plugInstance is not checked, and any other plug-in name gives null, because this host
        /// holds exactly one plug-in; HomeSeer routes the call to the named plug-in instance.
        /// </summary>
        public object PluginFunction(string plugName, string plugInstance, string procName, object[] parms)
            => plugName == PluginName ? Plugin.PluginFunction(procName, parms) : null;

        public string[] GetINISectionEx(string section, string fileName)
            => IniLines(fileName).SkipWhile(l => !l.Trim().Equals($"[{section}]", StringComparison.OrdinalIgnoreCase)).Skip(1)
                .TakeWhile(l => !l.TrimStart().StartsWith("[")).Where(l => l.Contains("=")).ToArray();

        public CAPI.CAPIControl[] CAPIGetControlEx(int dvRef, bool singleRangeEntry) => CAPIGetControl(dvRef);

        public CAPI.CAPIStatus CAPIGetStatus(int dvRef)
        {
            var dv = Device(dvRef);
            var graphic = dv.VGPairs.FirstOrDefault(p => p.PairType == VSVGPairs.VSVGPairType.Range
                ? dv.Value >= p.RangeStart && dv.Value <= p.RangeEnd : dv.Value == p.Set_Value);
            return new CAPI.CAPIStatus { Status = dv.StatusText(), ImageFile = graphic?.Graphic ?? dv.Image[this], Value = dv.Value };
        }

        /// <summary>HomeSeer's events; a test or the host adds them.</summary>
        public readonly List<strEventData> Events = new List<strEventData>();

        public int AddEvent(string group, string name)
        {
            lock (gate)
            {
                var ev = new strEventData { Event_Ref = Events.Count + 1, Event_Name = name, GroupName = group };
                Events.Add(ev);
                return ev.Event_Ref;
            }
        }

        public strEventData[] Event_Info_All() { lock (gate) return Events.ToArray(); }

        /// <summary>Runs the event: the stand-in records when; True (-1) when the event exists.</summary>
        public int TriggerEventByRef(int evRef)
        {
            lock (gate)
            {
                var at = Events.FindIndex(e => e.Event_Ref == evRef);
                if (at < 0) return 0;
                var ev = Events[at];
                ev.Last_Triggered = DateTime.Now;
                Events[at] = ev;
                Console.WriteLine($"Host: event {evRef} {ev.Event_Name} triggered");
                return -1;
            }
        }

        /// <summary>Scripts are not run (HomeSeer's script engine is not rebuilt): each call is recorded and logged.</summary>
        public readonly List<string> ScriptRuns = new List<string>();

        public object RunScript(string scriptName, bool wait, bool singleInstance) => RunScriptFunc(scriptName, "Main", null, wait, singleInstance);

        public object RunScriptFunc(string scriptName, string functionName, object param, bool wait, bool singleInstance)
        {
            var run = $"{scriptName} {functionName}({string.Join(",", (param as object[] ?? new[] { param }).Where(p => p != null))})";
            lock (gate) ScriptRuns.Add(run);
            Console.WriteLine("Host: script " + run);
            return null;
        }

        /// <summary>
        /// No graph is drawn, so the result is always null, and the next two calls give empty
        /// lists, whereas HomeSeer returns the energy graph image and its graph and device ids.
        /// </summary>
        public Image Energy_GetGraph(int id, int dvRefs, int graphType, int days, string graphFormat) => null;
        public SortedList<int, string> Energy_GetGraphDataIDs() => new SortedList<int, string>();
        public SortedList<int, string> Energy_GetEnergyRefs(bool includeAll) => new SortedList<int, string>();

        /// <summary>The speaker clients registered with the speech side.</summary>
        public readonly List<IFromSpeaker> Speakers = new List<IFromSpeaker>();
        public readonly List<string> Recognized = new List<string>();

        string ISpeechAPI.version() => "10";
        string ISpeechAPI.Connect(string host, string instance, string ips, string user, string pass)
            => WEBValidateUser(user, pass) ? "" : "Bad user/pass";

        string ISpeechAPI.RecognizeRaw(string phrase, string host, string instance)
        {
            lock (gate) Recognized.Add(phrase);
            Console.WriteLine($"Host: heard \"{phrase}\" from {host}:{instance}");
            return "";
        }

        /// <summary>HomeSeer speaks: the text goes to every speaker client.</summary>
        public void Speak(string text)
        {
            foreach (var speaker in Speakers.ToList()) speaker.SpeakText(text, false);
        }
    }
}

namespace HomeSeerAPI
{
    public partial interface IAppCallbackAPI
    {
        void RegisterConfigLink(WebPageDesc link);
    }
}

namespace HomeSeer3.StandIn
{
    public partial class StandInHost
    {
        /// <summary>
        /// The body is empty, so the link is dropped, whereas HomeSeer adds it to its plug-in
        /// configuration links.
        /// </summary>
        public void RegisterConfigLink(WebPageDesc link) { }
    }
}

namespace Scheduler.Classes
{
    public partial class DeviceClass
    {
        public HSProperty<string> Image { get; } = new HSProperty<string>("");
        public HSProperty<string> Location { get; } = new HSProperty<string>("");
        public HSProperty<string> Location2 { get; } = new HSProperty<string>("");
        public HSProperty<Enums.eRelationship> Relationship { get; } = new HSProperty<Enums.eRelationship>();
        public HSProperty<int[]> AssociatedDevices { get; } = new HSProperty<int[]>(new int[0]);
        public DeviceTypeInfo_m.DeviceTypeInfo DeviceType_Get(object hs) => DeviceType_Set[hs] ?? new DeviceTypeInfo_m.DeviceTypeInfo();
    }
}

namespace Scheduler.PageBuilderAndMenu
{
    public partial class clsPageBuilder
    {
        public static string DivStart(string id, string attributes) => $"<div id=\"{id}\" {attributes}>";
        public static string DivEnd() => "</div>";
    }
}

namespace Scheduler
{
    public partial class clsJQuery
    {
        public partial class jqTextBox { public string dialogCaption; }
        public partial class jqButton { public string imagePathNormal, toolTip; }

        /// <summary>A check box; the page's script posts its id with "checked" or "unchecked".</summary>
        public partial class jqCheckBox
        {
            public string id, label, pageName;
            public bool autoPostBack, submitForm, @checked;
            public jqCheckBox(string name, string label, string pageName, bool autoPostBack, bool submitForm)
            { id = name; this.label = label; this.pageName = pageName; this.autoPostBack = autoPostBack; this.submitForm = submitForm; }
            public string Build() => $"<input type=\"checkbox\" id=\"{id}\" name=\"{id}\"{(@checked ? " checked" : "")}>{System.Web.HttpUtility.HtmlEncode(label)}";
        }

        /// <summary>A panel that opens and closes under its tab name.</summary>
        public partial class jqSlidingTab
        {
            public string id, pageName;
            public bool submitForm;
            public readonly SlidingTab tab = new SlidingTab();
            public jqSlidingTab(string name, string pageName, bool submitForm) { id = name; this.pageName = pageName; this.submitForm = submitForm; }
            public string Build() => $"<details id=\"{id}\"><summary>{System.Web.HttpUtility.HtmlEncode(tab.tabName.Unselected)}</summary>{tab.content}</details>";

            public partial class SlidingTab
            {
                public readonly TabName tabName = new TabName();
                internal readonly System.Text.StringBuilder content = new System.Text.StringBuilder();
                public void AddContent(string html) => content.Append(html);
            }

            public partial class TabName { public string Selected = "", Unselected = ""; }
        }
    }
}
