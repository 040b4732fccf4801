/*
 * Dashboard widget for a media player device, identified by DeviceRef, persisted through
 * Newtonsoft.Json. Its flags choose which player parts are shown, and all of them default to true.
 * The copy constructor moves a widget onto another dashboard with the same device and flags.
 */
using Newtonsoft.Json;

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    [JsonObject]
    public class MediaWidget : Widget
    {
        [JsonProperty("DeviceRef")]
        public string DeviceRef { get; }

        [JsonProperty("ShowFeatureBar")]
        public bool ShowFeatureBar { get; set; } = true;

        [JsonProperty("ShowLocation1")]
        public bool ShowLocation1 { get; set; } = true;

        [JsonProperty("ShowLocation2")]
        public bool ShowLocation2 { get; set; } = true;

        [JsonProperty("ShowVolume")] 
        public bool ShowVolume { get; set; } = true;

        [JsonProperty("ShowPlayerControls")]
        public bool ShowPlayerControls { get; set; } = true;

        [JsonProperty("ShowPlayerStatus")]
        public bool ShowPlayerStatus { get; set; } = true;

        [JsonProperty("ShowArtwork")]
        public bool ShowArtwork { get; set; } = true;

        [JsonProperty("ShowDuration")] 
        public bool ShowDuration { get; set; } = true;

        
        [JsonConstructor]
        public MediaWidget(string deviceRef) : base(EWidgetType.Media)
        {
            // No span is set here, so the layout is whatever the base constructor provides.
            DeviceRef = deviceRef;
        }

        public MediaWidget(MediaWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            DeviceRef = widget.DeviceRef;
            CopyFrom(widget);
        }

        /// <summary>
        /// Copies all eight display flags; MediaWidget does not override Equals or GetHashCode, so
        /// comparisons rely on the Widget implementation.
        /// </summary>
        private void CopyFrom(MediaWidget widget)
        {
            ShowFeatureBar = widget.ShowFeatureBar;
            ShowLocation1 = widget.ShowLocation1;
            ShowLocation2 = widget.ShowLocation2;
            ShowVolume = widget.ShowVolume;
            ShowPlayerControls = widget.ShowPlayerControls;
            ShowPlayerStatus = widget.ShowPlayerStatus;
            ShowArtwork = widget.ShowArtwork;
            ShowDuration = widget.ShowDuration;
        }
    }
}
