/*
 * Serves the Manage Hubs page: renders the table body listing every known hub and handles the
 * page's delete, sync and save requests. Both paths read or change the controller's shared Hubs
 * collection only while holding a lock on it, so rendering and edits from concurrent requests do
 * not overlap.
 */
using System.Collections.Generic;
using System.Text;
using System.Collections.Specialized;
using System.Web;

namespace HSPI_HarmonyHub
{
    class ManageHubsPage : IFeaturePage
    {
        public string Name => "manage-hubs.html";

        public string Title => "Manage Hubs";

        private Controller _controller = Controller.GetInstance();

        public ManageHubsPage()
        {

        }

        public string GetHtmlFragment(string fragment)
        {
            string html = "";
            switch (fragment)
            {
                case "hublist":
                    StringBuilder sb = new StringBuilder();
                    sb.AppendLine("<tbody>");
                    // Holding the lock for the whole loop keeps PostBackProc from removing a hub
                    // while the collection is being enumerated; hub values are HTML-encoded so
                    // names cannot break the markup.
                    lock (_controller.Hubs)
                    foreach (var hub in _controller.Hubs.Values)
                    {
                        sb.AppendLine("<tr>");
                        sb.AppendLine($"<td>{HttpUtility.HtmlEncode(hub.Id)}</td>");
                        sb.AppendLine($"<td>{HttpUtility.HtmlEncode(hub.Name)}</td>");
                        sb.AppendLine($"<td>{HttpUtility.HtmlEncode(hub.IpAddress)}</td>");
                        sb.AppendLine($"<td><i class='fas fa-trash-alt fa-point' data-toggle='tooltip' data-placement='top' title='Delete Hub' action='delete_hub' hub-id='{HttpUtility.HtmlEncode(hub.Id)}'></i></td>");
                        sb.AppendLine("</tr>");
                    }
                    sb.AppendLine("</tbody>");
                    html = sb.ToString();
                    break;

                default:
                    // An unknown fragment name returns error text instead of markup.
                    html = "error: unknown fragment " + fragment;
                    break;
            }

            return html;
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            // The posted data is parsed as a URL-encoded form, e.g. action=delete_hub&hub-id=abc.
            NameValueCollection parts = HttpUtility.ParseQueryString(data);
            if (parts["hub-id"] == null)
                return "['PAGE_POPMESSAGE', 'Hub ID is Missing']";

            HubController hub;
            lock (_controller.Hubs)
                if (!_controller.Hubs.TryGetValue(parts["hub-id"], out hub))
                    return $"['PAGE_POPMESSAGE', 'Can\'t find Hub {parts["hub-id"]  }']";
                        
            // The hub reference was taken under the lock, but the actions run outside it; deletion
            // calls Delete on the hub before removing its entry.
            if (parts["action"] == "delete_hub")
            {
                // delete the hub
                hub.Delete();
                lock (_controller.Hubs)
                    _controller.Hubs.Remove(parts["hub-id"]);
            }
            else if (parts["action"] == "sync_hub")
            {
                // sync the hub
                hub.Sync();
            }
            else if (parts["action"] == "save_hub")
            {
                // save the hub
                if (parts["hub-name"] != null && hub.Name != parts["hub-name"]) hub.Rename(parts["hub-name"]);
                // Each field is applied only when it was posted and differs from the current
                // value.
                if (parts["hub-ip-address"] != null && hub.IpAddress != parts["hub-ip-address"]) hub.SwapIpAddress(parts["hub-ip-address"]);
            }

            // Any action not matched above, including a missing one, falls through to this refresh
            // reply.
            return "['PAGE_REFRESH', 'true']";
        }
    }
}
