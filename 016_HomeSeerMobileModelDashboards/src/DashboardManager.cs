using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using HomeSeerMobile.Model.Dashboards;
using HomeSeerMobile.Model.Dashboards.Widgets;
using Newtonsoft.Json;

namespace HomeSeerUtil
{
    /// <summary>
    /// Gives each user their own dashboards, kept in one JSON file (a WidgetFile) per user under
    /// the folder given to the constructor. A user's set is read once and then kept in memory.
    /// </summary>
    public class DashboardManager
    {
        private readonly string _folder;
        private readonly Dictionary<int, UserDashboards> _users = new Dictionary<int, UserDashboards>();

        public DashboardManager(string folder)
        {
            _folder = folder;
        }

        public UserDashboards GetUserDashboards(int userId)
        {
            lock (_users)
            {
                if (!_users.TryGetValue(userId, out var user))
                {
                    user = new UserDashboards(Path.Combine(_folder, "dashboards_" + userId + ".json"));
                    _users[userId] = user;
                }
                return user;
            }
        }

        public class UserDashboards
        {
            private readonly string _file;
            private readonly List<Widget> _widgets;
            private readonly List<Dashboard> _dashboards;

            /// <summary>
            /// Edit mode of the dashboard page; kept in memory only.
            /// </summary>
            public bool EditMode { get; set; }

            public UserDashboards(string file)
            {
                _file = file;
                var widgetFile = File.Exists(file) ? JsonConvert.DeserializeObject<WidgetFile>(File.ReadAllText(file)) : new WidgetFile();
                // GetWidgets first: it may add the dashboards that recovered widgets are put on.
                _widgets = widgetFile.GetWidgets();
                _dashboards = widgetFile.GetDashboards();
            }

            public List<Dashboard> Dashboards() => _dashboards.OrderBy(d => d.Index).ToList();

            /// <summary>
            /// All widgets, in their order on the dashboards.
            /// </summary>
            public List<Widget> Widgets() => _widgets.OrderBy(w => w.Row).ThenBy(w => w.Column).ToList();

            public Widget WidgetById(string id) => _widgets.FirstOrDefault(w => w.Id == id);

            public string DashboardNameById(string id) => _dashboards.FirstOrDefault(d => d.Id == id)?.Name;

            public bool DashboardNameExists(string name) => _dashboards.Any(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));

            /// <summary>
            /// The dashboard of that name, added at the end of the order when there is none.
            /// </summary>
            public Dashboard AddDashboard(string name)
            {
                var dashboard = _dashboards.FirstOrDefault(d => d.Name == name);
                if (dashboard == null)
                {
                    dashboard = new Dashboard(name) { Index = _dashboards.Count, NumRows = 200 };
                    _dashboards.Add(dashboard);
                    SaveDashboards();
                }
                return dashboard;
            }

            public void ClearDefaultDashboard()
            {
                foreach (var dashboard in _dashboards)
                    dashboard.Default = false;
            }

            /// <summary>
            /// Removes the dashboard and the widgets on it.
            /// </summary>
            public void DeleteDashboard(string id)
            {
                _dashboards.RemoveAll(d => d.Id == id);
                _widgets.RemoveAll(w => w.DashboardId == id);
                SaveDashboards();
            }

            public void DeleteWidget(string id)
            {
                _widgets.RemoveAll(w => w.Id == id);
                SaveDashboards();
            }

            /// <summary>
            /// Puts the widget in place of the one with its Id (or adds it) and saves.
            /// </summary>
            public void SaveWidget(Widget widget)
            {
                var index = _widgets.FindIndex(w => w.Id == widget.Id);
                if (index < 0)
                    _widgets.Add(widget);
                else
                    _widgets[index] = widget;
                SaveDashboards();
            }

            public bool WidgetOrderUp(string id, ref Widget widget2) => MoveWidget(id, -1, ref widget2);

            public bool WidgetOrderDown(string id, ref Widget widget2) => MoveWidget(id, 1, ref widget2);

            /// <summary>
            /// Swaps the widget with its neighbour on the same dashboard (Row is the card order);
            /// false when it is already first or last.
            /// </summary>
            private bool MoveWidget(string id, int step, ref Widget widget2)
            {
                var widget = WidgetById(id);
                if (widget == null)
                    return false;
                var cards = Widgets().Where(w => w.DashboardId == widget.DashboardId).ToList();
                for (int i = 0; i < cards.Count; i++)
                    cards[i].Row = i;
                int other = cards.IndexOf(widget) + step;
                if (other < 0 || other >= cards.Count)
                    return false;
                widget2 = cards[other];
                widget2.Row = widget.Row;
                widget.Row = other;
                SaveDashboards();
                return true;
            }

            public void SaveDashboards()
            {
                Directory.CreateDirectory(Path.GetDirectoryName(_file));
                File.WriteAllText(_file, JsonConvert.SerializeObject(new WidgetFile(_widgets, _dashboards), Formatting.Indented));
            }
        }
    }
}
