/*
 * Dashboard widget that runs a stored event, identified by EventId and EventName. Both are fixed
 * at construction and persisted through Newtonsoft.Json. New widgets span 1 column by 2 rows, take
 * the event name as the widget name and ask for confirmation before control. The copy constructor
 * moves a widget onto another dashboard.
 */
using HomeSeerMobile.Model.Events;
using Newtonsoft.Json;

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    [JsonObject]
    public class EventWidget : Widget
    {
        [JsonProperty("EventId")]
        public int EventId { get; }
        [JsonProperty("EventName")]
        public string EventName { get; }

        [JsonIgnore]
        public HsEvent Event => new HsEvent(EventName,EventId);

        public EventWidget(HsEvent @event) : this(@event.Id, @event.Name)
        {
        }

        [JsonConstructor]
        public EventWidget(int eventId,string eventName) : base(EWidgetType.Event)
        {
            EventId = eventId;
            EventName = eventName;
            Name = EventName;
            RowSpan = 2;
            ColumnSpan = 1;
            ConfirmBeforeControl = true;
        }

        public EventWidget(EventWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            EventId = widget.EventId;
            EventName = widget.EventName;
            CopyFrom(widget);
        }

        private void CopyFrom(EventWidget widget)
        {
            // Only ConfirmBeforeControl is copied here; the constructor has already set the id and
            // name.
            ConfirmBeforeControl = widget.ConfirmBeforeControl;
        }


        protected bool Equals(EventWidget other)
        {
            // Both EventId and EventName must match, besides the base widget fields.
            return base.Equals(other) && EventId == other.EventId && EventName == other.EventName;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != this.GetType()) return false;
            return Equals((EventWidget)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = base.GetHashCode();
                hashCode = (hashCode * 397) ^ EventId;
                hashCode = (hashCode * 397) ^ (EventName != null ? EventName.GetHashCode() : 0);
                return hashCode;
            }
        }
    }
}
