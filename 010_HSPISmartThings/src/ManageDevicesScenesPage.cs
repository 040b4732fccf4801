/*
 * Handles posts from the device and scene management page. The body is parsed as a query string,
 * and its "action" value chooses between reading devices or scenes from SmartThings and saving and
 * importing a selection. Replies are bracketed lists of command and value strings: PAGE_POPMESSAGE
 * shows text, and PAGE_REFRESH reloads the page, which follows each successful read so the new
 * list appears.
 */
using System.Collections.Specialized;
using System.Linq;
using System.Web;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;

namespace HSPI_SmartThings
{
    class ManageDevicesScenesPage : IFeaturePage
    {
        public string Name { get { return "manage-devices-scenes.html"; } }
        public string Title { get { return "Manage Devices and Scenes"; } }

        private Controller _controller = Controller.GetInstance();


        /// <summary>
        /// This page serves no fragments, so any name returns error text.
        /// </summary>
        public string GetHtmlFragment(string fragment)
        {
            return "error: unknown fragment " + fragment;
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            NameValueCollection parts = HttpUtility.ParseQueryString(data);
            if (parts["action"] == "read_devices")
            {
                if (!_controller.ReadDevices())
                {
                    return "['PAGE_POPMESSAGE', 'Error while reading devices from SmartThings. Check the logs for more information']";
                }
                return "['PAGE_POPMESSAGE', 'Successfully read devices from SmartThings.','PAGE_REFRESH', 'true']";
            }
            else if (parts["action"] == "import_devices")
            {
                // Every posted key, "action" included, is passed as a candidate id; only keys
                // equal to a read device id become selected, and the import runs only after the
                // save succeeds.
                if (!_controller.SaveSelectedDevices(parts.AllKeys))
                {
                    return "['PAGE_POPMESSAGE', 'Error while saving selected devices. Check the logs for more information']";
                }
                if (!_controller.ImportSelectedDevices())
                {
                    return "['PAGE_POPMESSAGE', 'Error while importing selected devices. Check the logs for more information']";
                }
                return "['PAGE_POPMESSAGE', 'Successfully created or updated HomeSeer devices']";
            }
            else if (parts["action"] == "read_scenes")
            {
                if (!_controller.ReadScenes())
                {
                    return "['PAGE_POPMESSAGE', 'Error while reading scenes from SmartThings. Check the logs for more information']";
                }
                return "['PAGE_POPMESSAGE', 'Successfully read scenes from SmartThings.','PAGE_REFRESH', 'true']";
            }
            else if (parts["action"] == "import_scenes")
            {
                // Same flow as the device import, checked against the scenes from the last read.
                if (!_controller.SaveSelectedScenes(parts.AllKeys))
                {
                    return "['PAGE_POPMESSAGE', 'Error while saving selected scenes. Check the logs for more information']";
                }
                if (!_controller.ImportSelectedScenes())
                {
                    return "['PAGE_POPMESSAGE', 'Error while importing selected scenes. Check the logs for more information']";
                }
                return "['PAGE_POPMESSAGE', 'Successfully created or updated HomeSeer devices']";
            }
            else
            {
                // A missing or unknown action only asks the page to refresh.
                return "['PAGE_REFRESH', 'true']";
            }
        }
    }
}
