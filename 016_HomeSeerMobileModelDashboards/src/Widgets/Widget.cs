/*
 * Defines the widget kinds and the shared base that each kind extends, serialized by
 * Newtonsoft.Json under fixed property names. A subclass passes its kind to the protected
 * constructor, or uses the copy constructor to put an existing widget onto another dashboard while
 * keeping its identity. Equality compares identity, placement and size. The hash uses only Id,
 * Type and DashboardId, which equality also compares, so equal widgets hash alike.
 */
using System;
using Newtonsoft.Json;

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    public enum EWidgetType
    {
        Device,
        Thermostat,
        Media,
        Event,
        Camera
    }

    /// <summary>
    /// Base of every dashboard tile: its identity, the dashboard it sits on and its place on the
    /// dashboard grid.
    /// </summary>
    [JsonObject]
    public abstract class Widget
    {
        [JsonProperty("Id")]
        public string Id { get; private set; } = Guid.NewGuid().ToString("N");

        [JsonProperty("Name")]
        public string Name { get; set; }

        /// <summary>
        /// Type is set by the constructor, and the JsonProperty attribute also lets the
        /// deserializer write it through the private setter.
        /// </summary>
        [JsonProperty("Type")]
        public EWidgetType Type { get; private set; }

        [JsonProperty("DashboardId")]
        public string DashboardId { get; set; }

        [JsonProperty("Column")]
        public int Column { get; set; }

        [JsonProperty("Row")]
        public int Row { get; set; }

        [JsonProperty("ColumnSpan")]
        public int ColumnSpan { get; set; } = 1;

        [JsonProperty("RowSpan")]
        public int RowSpan { get; set; } = 1;

        [JsonProperty("ConfirmBeforeControl")]
        public bool ConfirmBeforeControl { get; set; }

        [JsonProperty("ShowName")]
        public bool ShowName { get; set; } = true;

        protected Widget(EWidgetType type)
        {
            Type = type;
        }

        /// <summary>
        /// The same widget placed on another dashboard: it keeps its Id, name and grid place.
        /// </summary>
        protected Widget(Widget widget, string dashboardId) : this(widget.Type)
        {
            Id = widget.Id;
            Name = widget.Name;
            DashboardId = dashboardId;
            Column = widget.Column;
            Row = widget.Row;
            ColumnSpan = widget.ColumnSpan;
            RowSpan = widget.RowSpan;
            // ConfirmBeforeControl is not copied, so the copy takes its default of false.
            ShowName = widget.ShowName;
        }

        /// <summary>
        /// ConfirmBeforeControl and ShowName take no part here, so widgets that differ only in
        /// those compare equal.
        /// </summary>
        protected bool Equals(Widget other)
        {
            return Id == other.Id && Name == other.Name && Type == other.Type && DashboardId == other.DashboardId
                && Column == other.Column && Row == other.Row && ColumnSpan == other.ColumnSpan && RowSpan == other.RowSpan;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Requiring the exact runtime type means a subclass instance never equals an instance
            // of a different widget class, even when every base field matches.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((Widget)obj);
        }

        public override int GetHashCode()
        {
            // The unchecked block lets multiplying by 397 wrap on overflow instead of throwing in
            // a checked build.
            unchecked
            {
                var hashCode = Id != null ? Id.GetHashCode() : 0;
                hashCode = (hashCode * 397) ^ (int)Type;
                hashCode = (hashCode * 397) ^ (DashboardId != null ? DashboardId.GetHashCode() : 0);
                return hashCode;
            }
        }
    }
}
