/*
 * Handles post-backs from the Manage Devices feature page. The URL-encoded data is parsed and the
 * action field chooses discovery, sync or delete of one mapping. The reply is a bracketed list of
 * page command and value pairs.
 */
using HomeSeer.PluginSdk;
using System.Collections.Specialized;
using System.Web;

namespace HSPI_LIFX
{
    class ManageDevicesPage : IFeaturePage
    {
        public string Name => "manage-devices.html";

        public string Title => "Manage Devices";
        Controller _controller = Controller.GetInstance();

        /// <summary>
        /// Serves no fragments and always returns an error string.
        /// </summary>
        public string GetHtmlFragment(string fragment)
        {
            return "error: unknown fragment " + fragment;
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            NameValueCollection parts = HttpUtility.ParseQueryString(data);
            if (parts["action"] == "discover_devices")
            {
                if (!_controller.DiscoverDevices())
                {
                    return "['PAGE_POPMESSAGE', 'Error while discovering LIFX devices. Check the logs for more information']";
                }
                return "['PAGE_POPMESSAGE', 'Discovery completed.','PAGE_REFRESH', 'true']";
            }

            // device-id must be the MAC address key used in DeviceMappings.
            if (parts["action"] == "sync_device" || parts["action"] == "delete_device")
            {
                if (parts["device-id"] == null)
                {
                    return "['PAGE_POPMESSAGE', 'Device ID is Missing']";
                }
                if (!_controller.DeviceMappings.ContainsKey(parts["device-id"]))
                {
                    return $"['PAGE_POPMESSAGE', 'Can\'t find Device {parts["device-id"]}']";
                }
                var device = _controller.DeviceMappings[parts["device-id"]];
                if (parts["action"] == "sync_device")
                {
                    device.CreateUpdateHsDevice(true);
                } else if (parts["action"] == "delete_device")
                {
                    device.Delete();
                    // The mapping is removed only after Delete returns, so if Delete throws, the
                    // mapping stays in the dictionary.
                    _controller.DeviceMappings.Remove(parts["device-id"]);
                }
            }

            // Also reached for an unrecognised or missing action, which just refreshes the page.
            return "['PAGE_REFRESH', 'true']";
        }
    }
}
