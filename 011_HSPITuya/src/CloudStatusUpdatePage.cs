/*
 * Receives pushed device status as JSON in a postback, deserializes it as OMDeviceUpdate and
 * passes it to the shared controller. Errors are logged and swallowed, and the reply is always
 * empty.
 */
using HomeSeer.Web;
using Newtonsoft.Json;
using System;

namespace HSPI_Tuya
{
    internal class CloudStatusUpdatePage : IFeaturePage
    {
        Controller _controller = Controller.GetInstance();

        public string Name => "cloud-status-update.html";

        public string Title => "Cloud Status Update";

        public string GetHtmlFragment(string fragment)
        {
            // No fragments are served; the page only takes postbacks.
            return "";
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            try
            {
                Logger.LogDebug("Received new status update: {0}", data);
                OMDeviceUpdate update = JsonConvert.DeserializeObject<OMDeviceUpdate>(data);
                _controller.UpdateDeviceStatusFromOpenMessage(update);
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
                
            }
            return "";
        }
    }
}
