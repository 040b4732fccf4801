/*
 * Handles the form posted from the add-hub page. It reads an IP address and refuses any address
 * already held in the controller's hub map. It then connects to the hub, saves it, creates its
 * devices and starts its sleep-timer poll before adding it to the shared Hubs dictionary. Because
 * the hub is added only after every step succeeds, a failed connection or device creation leaves
 * no entry in Hubs. The first success also clears the controller's initial-setup flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace HSPI_HarmonyHub
{
    internal class AddHubPage : IFeaturePage
    {
        public string Name
        {
            get { return "add-hub.html"; }
        }

        public string Title
        {
            get { return "Add New Hub"; }
        }

        public string GetHtmlFragment(string fragment)
        {
            // This page serves no fragments, so every fragment request gets an empty string.
            return "";
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            string result = "";
            // The posted body is URL-encoded form data, such as "action=add-hub&ip-address=...",
            // which becomes a name/value collection keyed by "action" and "ip-address".
            var form = HttpUtility.ParseQueryString(data);

            string action = form["action"];
            // Any other or missing action skips all work and returns the empty string.
            if (action == "add-hub")
            {
                string ipAddress = form["ip-address"];
                if (String.IsNullOrEmpty(ipAddress))
                {
                    result = "error: missing ip-address";
                }
                else
                {
                    Controller controller = Controller.GetInstance();

                    IEnumerable<HubController> found;
                    // The lookup takes the same lock as every other access to Hubs. ToList copies
                    // the matches, so Count runs after the lock is released.
                    lock (controller.Hubs)
                        found = controller.Hubs.Values.Where(h => h.IpAddress == ipAddress).ToList();
                    // An address that is already registered returns at once, before any connection
                    // is attempted.
                    if (found.Count() > 0)
                    {
                        return String.Format("error: a hub with this IP Address ({0}) already exists in the system", ipAddress);
                    }


                    HubController hubController = HubController.CreateFromIpAddress(ipAddress);

                    try
                    {
                        // If the connection fails, the method returns an error before anything is
                        // saved or registered.
                        hubController.InitClient();
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex.Message);
                        Logger.LogTrace(ex.ToString());
                        return String.Format("error while connecting to Hub {0}: {1}", ipAddress, ex.Message);
                    }

                    try
                    {
                        // These steps run in order: save settings, create devices, start the
                        // timer. An exception in any of them returns an error and skips
                        // registration in Hubs.
                        hubController.SaveToIni();
                        hubController.SyncDevices();
                        hubController.InitSleepTimerPollTimer();
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex.Message);
                        Logger.LogTrace(ex.ToString());
                        return String.Format("error while creating devices for Hub {0}: {1}", ipAddress, ex.Message);
                    }

                    lock (controller.Hubs)
                        controller.Hubs[hubController.Id] = hubController;
                    // The first true-to-false change of this flag also registers the manage-hubs
                    // page, so that page appears only after a hub has been added.
                    controller.NeedsInitialSetup = false;

                    result = "HomeSeer has successfully connected to your Harmony Hub and created devices accordingly. Click Finish to go to the devices page.";
                }
            }

            return result;
        }
    }
}
