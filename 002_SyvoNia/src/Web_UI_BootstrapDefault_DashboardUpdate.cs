/*
 * Renders dashboard HTML fragments by running template files from the html folder under gExePath
 * through the web server's templating and queuing each result in divToUpdate under a div id.
 * UpdateDashboardMain fills the main dashboard area from dashboard_main.html.
 * UpdateStatusDivsDashboard finds the widget's device, picks a card template from that device's
 * modern type, and queues the result under "card_update_" plus the widget id. Errors in the main
 * update are logged, while errors in a card update are discarded.
 */
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Web;
using HomeSeerAPI;
using Scheduler;
using HomeSeerMobile.Model.Dashboards.Widgets;

namespace SyvoNia
{
    public partial class Web_UI_BootstrapDefault : Scheduler.PageBuilderAndMenu.clsPageBuilder
    {
        void UpdateDashboardMain(ref StateObject state, string querystring)
        {
            string html = "";
            try
            {
                html = Global_Vars.gWebServer.TemplateFile(ref state, File.ReadAllText(Global_Utils.FixPath(Global_Vars2.gExePath + @"\html\includes\dashboard_main.html")), querystring, "");
                divToUpdate.Add("dashboard-main-html", html);
            }
            catch (Exception ex)
            {
                // Nothing is added to divToUpdate on failure, so the main dashboard div receives
                // no new HTML.
                Global_Utils.WriteMon("4", "Error loading dashboard page: " + ex.Message, "", 0, "HomeSeer", 0, true, 0, 0);
            }
        }

        void UpdateStatusDivsDashboard(StateObject state, int childcontrolref, Widget w)
        {
            String html;
            int deviceRef = 0;
            try
            {
                html = "";
                // Device, Thermostat and Media widgets set deviceRef; any other widget type leaves
                // it at 0 and still looks up device 0.
                switch (w.Type)
                {
                    case EWidgetType.Device:
                        deviceRef = Convert.ToInt32(((DeviceWidget)w).DeviceRef);
                        break;
                    case EWidgetType.Thermostat:
                        deviceRef = Convert.ToInt32(((ThermostatWidget)w).DeviceRef);
                        break;
                    case EWidgetType.Media:
                        deviceRef = Convert.ToInt32(((MediaWidget)w).DeviceRef);
                        break;
                }

                var dv = Scheduler.Global_Utils.GetDeviceByRef(deviceRef);

                // The card choice below depends on this modern type, not on the widget type.
                var modern =  HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType);

                string card_type = "";
                // A modern thermostat selects the thermostat card, a media player the media card,
                // and anything else the general device card.
                switch (modern.Type)
                {
                    case HomeSeerUtil.PluginLegacyTypeUtil.ModernThermostat:
                        card_type = "card_thermostat.html";
                        break;
                    case HomeSeerUtil.PluginLegacyTypeUtil.ModernMedia:
                        card_type = "card_media.html";
                        break;
                    default:
                        card_type = "card_device.html";
                        break;
                }

                 // The query string passes the device and widget to the card template, so
                 // deviceRef 42 and widget Id 7 give "ref=42&widget_id=7". If reading or
                 // templating throws, the empty catch skips the Add, so that card gets no update.
                 html = Global_Vars.gWebServer.TemplateFile(ref state, File.ReadAllText(Global_Utils.FixPath(Global_Vars2.gExePath + @"\html\dashboard_cards\" + card_type)), "ref=" + deviceRef + "&widget_id=" + w.Id, "");
                 divToUpdate.Add("card_update_" + w.Id, html);
            }
            catch (Exception)
            {
            }
        }
    }
}
