/*
 * Dashboard widget for a camera, identified by CameraId and carrying a timestamp display flag, all
 * persisted through Newtonsoft.Json. A widget can be copied onto another dashboard or rebound to a
 * different camera. Equality combines the base widget's equality with CameraId.
 */
using HomeSeerMobile.Model.Devices;
using Newtonsoft.Json;

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    [JsonObject]
    public class CameraWidget : Widget
    {
        /// <summary>
        /// The device reference
        /// </summary>
        [JsonProperty("CameraId")]
        public string CameraId { get; }

        [JsonProperty("ShowTimestamp")]
        public bool ShowTimestamp { get; set; }

        [JsonConstructor]
        public CameraWidget(string cameraId) : base(EWidgetType.Camera)
        {
            CameraId = cameraId;
        }

        /// <summary>
        /// CameraId is get-only, so each constructor assigns it directly, while ShowTimestamp comes
        /// through CopyFrom.
        /// </summary>
        public CameraWidget(CameraWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            CameraId = widget.CameraId;
            CopyFrom(widget);
        }

        /// <summary>
        /// Copies everything, including the current dashboard id, then replaces the camera id with
        /// newCameraId.
        /// </summary>
        public CameraWidget(string newCameraId, CameraWidget widget) : this(widget, widget.DashboardId)
        {
            CameraId = newCameraId;
        }

        private void CopyFrom(CameraWidget widget)
        {
            ShowTimestamp = widget.ShowTimestamp;
        }

        protected bool Equals(CameraWidget other)
        {
            return base.Equals(other) && CameraId == other.CameraId;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // An exact runtime type match is required, and ShowTimestamp plays no part in
            // equality.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((CameraWidget)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = base.GetHashCode();
                // unchecked lets the multiplication wrap on overflow instead of throwing; a null
                // CameraId contributes 0.
                hashCode = (hashCode * 397) ^ (CameraId != null ? CameraId.GetHashCode() : 0);
                return hashCode;
            }
        }
    }
}
