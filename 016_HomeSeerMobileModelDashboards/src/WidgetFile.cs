/*
 * Stores dashboards and their widgets for Newtonsoft.Json, keeping one list per concrete widget
 * type so each type is written and read with its own fields. The data constructor splits a mixed
 * widget list into these typed lists. GetWidgets merges them back into one list and moves widgets
 * whose dashboard is missing onto a new recovery dashboard. GetDashboards returns the dashboards
 * in display order. Both getters change the stored Dashboard objects, so their results depend on
 * earlier calls. The file also declares three exception types: one for a missing widget and two
 * for grid placement errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeerMobile.Model.Dashboards.Widgets;
using Newtonsoft.Json;
using HomeSeerUtil.Util;

namespace HomeSeerMobile.Model.Dashboards
{
    [JsonObject]
    public class WidgetFile
    {
        #region Members

        private List<DeviceWidget> _deviceWidgets = new List<DeviceWidget>();
        [JsonProperty("DeviceWidgets")]
        public List<DeviceWidget> DeviceWidgets
        {
            get => _deviceWidgets;
            // A null assigned here, such as a JSON null, is replaced by an empty list, so the
            // getter never returns null; the other five list properties guard their setters the
            // same way.
            set => _deviceWidgets = value ?? new List<DeviceWidget>();
        }

        private List<ThermostatWidget> _thermostatWidgets = new List<ThermostatWidget>();
        [JsonProperty("ThermostatWidgets")]
        public List<ThermostatWidget> ThermostatWidgets
        {
            get => _thermostatWidgets;
            set => _thermostatWidgets = value ?? new List<ThermostatWidget>();
        }

        private List<EventWidget> _eventWidgets = new List<EventWidget>();
        [JsonProperty("EventWidgets")]
        public List<EventWidget> EventWidgets
        {
            get => _eventWidgets;
            private set => _eventWidgets = value ?? new List<EventWidget>();
        }

        private List<CameraWidget> _cameraWidgets = new List<CameraWidget>();
        [JsonProperty("CameraWidgets")]
        public List<CameraWidget> CameraWidgets
        {
            get => _cameraWidgets;
            private set => _cameraWidgets = value ?? new List<CameraWidget>();
        }

        private List<MediaWidget> _mediaWidgets = new List<MediaWidget>();
        [JsonProperty("MediaWidgets")]
        public List<MediaWidget> MediaWidgets
        {
            get => _mediaWidgets;
            private set => _mediaWidgets = value ?? new List<MediaWidget>();
        }

        private List<Dashboard> _dashboards = new List<Dashboard>();
        [JsonProperty("Dashboards")]
        public List<Dashboard> Dashboards
        {
            get => _dashboards;
            private set => _dashboards = value ?? new List<Dashboard>();
        }
        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Empty constructor that will be used by the serializer. Do not delete!
        /// </summary>
        [JsonConstructor]
        public WidgetFile()
        {
        }

        /// <summary>
        /// Constructor with data. 
        /// </summary>
        /// <param name="widgets"></param>
        public WidgetFile(List<Widget> widgets, List<Dashboard> dashboards)
        {
            // widgets must not be null; an entry whose runtime type matches none of the cases,
            // including a null entry, is skipped without error.
            foreach (var widget in widgets)
            {
                switch (widget)
                {
                    // ThermostatWidget must be tested before DeviceWidget, its base class; in the
                    // other order every thermostat would match the DeviceWidget case and land in
                    // DeviceWidgets.
                    case ThermostatWidget thermostatWidget:
                        ThermostatWidgets.Add(thermostatWidget);
                        continue;
                    case DeviceWidget deviceWidget:
                        DeviceWidgets.Add(deviceWidget);
                        continue;
                    case EventWidget eventWidget:
                        EventWidgets.Add(eventWidget);
                        continue;
                    case CameraWidget cameraWidget:
                        CameraWidgets.Add(cameraWidget);
                        continue;
                    case MediaWidget mediaWidget:
                        MediaWidgets.Add(mediaWidget);
                        continue;
                }
            }
            // A null dashboards argument ends up as an empty list because of the property's null
            // guard.
            Dashboards = dashboards;
        }

        /// <summary>
        /// Gets widgets from all the widget types and returns them as a list.
        /// Also handles widgets whose dashboards have been deleted from previous plugin instances.
        /// In this case, a new dashboard is created, and those widgets are recovered onto that dashboard.
        /// </summary>
        /// <returns></returns>
        public List<Widget> GetWidgets()
        {
            // Created before the loops so that every orphan copy can take its Id; it is added to
            // Dashboards only if at least one widget is recovered.
            var recoveryDashboard = new Dashboard("Recovered");

            // widgets that might have old or no dashboardId
            var recoverWidgets = new List<Widget>();
            // widgets with valid widget ids
            var widgets = new List<Widget>();

            foreach (var widget in MediaWidgets)
            {
                // A widget is an orphan when its DashboardId is empty or matches no Id in
                // Dashboards; the orphan is copied with the recovery dashboard id and the stored
                // widget is left unchanged.
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                {
                    recoverWidgets.Add(new MediaWidget(widget, recoveryDashboard.Id));
                }
                else
                    widgets.Add(widget);
            }
            foreach (var widget in ThermostatWidgets)
            {
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                {
                    recoverWidgets.Add(new ThermostatWidget(widget, recoveryDashboard.Id));
                }
                else
                    widgets.Add(widget);
            }

            foreach (var widget in DeviceWidgets)
            {
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                {
                    // Unfortunately all plugin realsed up to widget version 173 have a bug and do not save the thermostat widget type!
                    // refreshWidgets will fix that problem on AO start up, but we'll fix it also during this recovery
                    if (widget.Type == EWidgetType.Thermostat)
                    {
                        // The single-argument conversion copies device settings and grid position
                        // but no dashboard id, so a second copy attaches the recovery dashboard.
                        var thermostat = new ThermostatWidget(widget);
                        recoverWidgets.Add(new ThermostatWidget(thermostat, recoveryDashboard.Id));
                    }
                    else
                    {
                        recoverWidgets.Add(new DeviceWidget(widget, recoveryDashboard.Id));
                    }
                }
                else if (widget.Type == EWidgetType.Thermostat)
                {
                    // The same two-step conversion is used for a thermostat stored as a device
                    // widget whose dashboard exists; here it keeps its own DashboardId.
                    var thermostat = new ThermostatWidget(widget);
                    widgets.Add(new ThermostatWidget(thermostat, widget.DashboardId));
                }
                else
                {
                    widgets.Add(widget);
                }
            }

            foreach (var widget in EventWidgets)
            {
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                {
                    recoverWidgets.Add(new EventWidget(widget, recoveryDashboard.Id));
                }
                else
                    widgets.Add(widget);
            }

            foreach (var widget in CameraWidgets)
            {
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                {
                    recoverWidgets.Add(new CameraWidget(widget, recoveryDashboard.Id));
                }
                else
                    widgets.Add(widget);
            }

            if (recoverWidgets.Count == 0)
            {
                // nothing to recover, return old dashboards/widgets
                return widgets;
            }

            // Result order is media, thermostat, device, event and camera widgets, followed by all
            // recovered copies.
            widgets.AddRange(recoverWidgets);
            // The default "My Home" dashboard with Index 0 is added ahead of the recovery
            // dashboard, so it comes first in the list.
            if (this.Dashboards.Count == 0)
            {
                // no dashboards, create a default one
                Dashboards.Add(GetDefaultDashboard());
            }

            // Only Dashboards changes; the typed widget lists still hold the original dashboard
            // ids, so a later call finds the same orphans again.
            Dashboards.Add(recoveryDashboard);

            return widgets;
        }


        /// <summary>
        /// Dashboards with Index 0 or more keep their list order and are not re-sorted by Index.
        /// Those with a negative Index are sorted by Name and numbered on from the end. Example:
        /// A(0), B(1), plus "Zed" and "Den" at -1, gives Den 2 and Zed 3. The new Index values are
        /// written into the shared Dashboard objects, so later calls treat them as indexed.
        /// </summary>
        public List<Dashboard> GetDashboards()
        {
            var dashboardList = Dashboards
                .Where(s => s.Index >= 0).ToList();

            var unsorted = Dashboards
                .Where(s => s.Index < 0)
                .OrderBy(s => s.Name);

            foreach (var dashboard in unsorted)
            {
                dashboard.Index = dashboardList.Count;
                dashboardList.Add(dashboard);
            }

            foreach (var dashboard in dashboardList)
            {
                // Every returned dashboard has NumRows overwritten with 200, replacing any saved
                // value.
                dashboard.NumRows = 200;
            }


            return dashboardList;
        }

        /// <summary>
        /// Called only by GetWidgets, when it recovers widgets and no dashboards exist.
        /// </summary>
        private static Dashboard GetDefaultDashboard() => new Dashboard("My Home") { Index = 0 };

        #endregion

    }

    /// <summary>
    /// Has only the fixed-message constructor, with no custom message or inner exception.
    /// </summary>
    public class WidgetNotFoundException : Exception
    {
        public WidgetNotFoundException() : base("A widget with the specified ID was not found")
        {
        }
    }

    public class WidgetVerticalAlignmentException : Exception
    {
        /// <summary>
        /// The parameterless form uses this fixed message; the other constructors take a caller's
        /// message and, optionally, an inner exception.
        /// </summary>
        public WidgetVerticalAlignmentException() : base("Widget cannot be placed on grid because its top or bottom edge is beyond the bounds of the height of the grid")
        {
        }

        public WidgetVerticalAlignmentException(string message) : base(message)
        {
        }

        public WidgetVerticalAlignmentException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }


    /// <summary>
    /// Horizontal counterpart of the vertical alignment exception, with the same three
    /// constructors.
    /// </summary>
    public class WidgetHorizontalAlignmentException : Exception
    {
        public WidgetHorizontalAlignmentException() : base("Widget cannot be placed on grid because its left or right edge is beyond the bounds of the width of the grid")
        {
        }

        public WidgetHorizontalAlignmentException(string message) : base(message)
        {
        }

        public WidgetHorizontalAlignmentException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

}
