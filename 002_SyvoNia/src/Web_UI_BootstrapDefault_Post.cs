using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json.Linq;
using HomeSeerMobile.Model.Dashboards.Widgets;

namespace SyvoNia
{
    public partial class Web_UI_BootstrapDefault : Scheduler.PageBuilderAndMenu.clsPageBuilder
    {
        /// <summary>
        /// The poll thread of this page object; polldb starts it and pollbackdb ends it.
        /// </summary>
        System.Threading.Thread pollth;

        /// <summary>
        /// The web server hands each post of the dashboard page here. The answer is the JSON that
        /// the page's script applies: "pre" commands, then "divs" (div id to html), then
        /// "commands".
        /// </summary>
        public string PostDashboard(ref StateObject state, string querystring)
        {
            lock (this)
            {
                try
                {
                    DashboardPost(ref state, querystring);
                    return new JObject(new JProperty("pre", ToJson(pageCommandsPre)), new JProperty("divs", ToJson(divToUpdate)), new JProperty("commands", ToJson(pageCommands))).ToString();
                }
                finally
                {
                    pageCommandsPre.Clear();
                    divToUpdate.Clear();
                    pageCommands.Clear();
                }
            }
        }

        static JObject ToJson(NameValueCollection values)
        {
            var json = new JObject();
            foreach (string key in values.Keys)
                json[key] = values[key];
            return json;
        }

        /// <summary>
        /// Polls the devices of the named dashboard every few seconds until the thread is
        /// aborted: each device card's device is read again, so the open pages redraw it.
        /// </summary>
        void PollThreadDB(string dashboard_name)
        {
            var user = Global_UtilsHS4.functions.user;
            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Polling the devices of dashboard " + dashboard_name);
            while (true)
            {
                var udb = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(user));
                var dashboard = udb.Dashboards().FirstOrDefault(d => d.Name == dashboard_name);
                foreach (var widget in udb.Widgets().Where(w => dashboard != null && w.DashboardId == dashboard.Id))
                {
                    string deviceRef = (widget as DeviceWidget)?.DeviceRef ?? (widget as MediaWidget)?.DeviceRef;
                    if (int.TryParse(deviceRef, out var dvRef) && Global_Utils.GetDeviceByRef(dvRef) != null)
                        Global_UtilsHS4.functions.DeviceChanged(dvRef);
                }
                System.Threading.Thread.Sleep(5000);
            }
        }

        /// <summary>
        /// Sets the device to the posted value; the pages of every session redraw it on their
        /// next update_status.
        /// </summary>
        void ControlDeviceLocal(int dvRef, NameValueCollection parts, string session)
        {
            double value = Convert.ToDouble(parts["value"], CultureInfo.InvariantCulture);
            Global_Utils.SetDeviceValue(dvRef, value);
        }
    }
}
