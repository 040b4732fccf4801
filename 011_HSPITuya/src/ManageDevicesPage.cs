/*
 * Handles form posts from the device management page. The read_devices action re-reads the device
 * list from the cloud. The import_devices action saves the posted ids as the selection and then
 * creates or updates HomeSeer devices for them. Replies are page command strings that show popup
 * messages or request a refresh.
 */
using System.Web;

namespace HSPI_Tuya
{
    class ManageDevicesPage : IFeaturePage
    {
        private Controller _controller = Controller.GetInstance();

        public string Name => "manage-devices.html";

        public string Title => "Manage Devices";

        public string GetHtmlFragment(string fragment)
        {
            return "error: unknown fragment " + fragment;
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            // The post body is form-encoded, e.g. "action=read_devices" gives dataNv["action"] ==
            // "read_devices".
            var dataNv = HttpUtility.ParseQueryString(data);

            if (dataNv["action"] == "read_devices")
            {
                if (!_controller.ReadDevices())
                {
                    return "['PAGE_POPMESSAGE', 'Error while reading devices from Tuya. Check the logs for more information']";
                }
                else
                {
                    return "['PAGE_POPMESSAGE', 'Successfully read devices from Tuya.','PAGE_REFRESH', 'true']";
                }
            }
            else if (dataNv["action"] == "import_devices")
            {
                // Every form field name is passed as a device id; SaveSelectedDevices keeps only
                // the names that match a read device id. Import runs only if saving succeeds.
                if (!_controller.SaveSelectedDevices(dataNv.AllKeys))
                {
                    return "['PAGE_POPMESSAGE', 'Error while saving selected devices. Check the logs for more information']";
                }
                else if (!_controller.ImportSelectedDevices())
                {
                    return "['PAGE_POPMESSAGE', 'Error while importing selected devices. Check the logs for more information']";
                }
                else
                {
                    return "['PAGE_POPMESSAGE', 'Successfully created or updated HomeSeer devices']";
                }
            }

            // Any other or missing action just refreshes the page.
            return "['PAGE_REFRESH', 'true']";
        }
    }
}
