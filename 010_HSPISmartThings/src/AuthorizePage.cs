/*
 * Receives the authorization form post, stores its trimmed token on the shared Controller
 * singleton and asks the controller to initialize SmartThings data with it; the returned string is
 * the message shown to the user.
 */
using HomeSeer.PluginSdk;
using System;
using System.Web;
using HomeSeer.PluginSdk.Pages;

namespace HSPI_SmartThings
{
    class AuthorizePage : IFeaturePage
    {
        private Controller _controller = Controller.GetInstance();
        public string Name { get => "authorize.html";  }

        public string Title { get => "Authorize"; }


        public string GetHtmlFragment(string fragment)
        {
            throw new NotImplementedException();
        }

        public string PostBackProc(string data, string user, int userRights)
        {
            var formVars = HttpUtility.ParseQueryString(data);

            if (formVars["token"] == null)
            {
                return "error: token is null";
            }

            // The token is stored before InitSTData runs and stays in place even if that call
            // fails.
            _controller.AccessToken = formVars["token"].Trim();

            if (_controller.InitSTData())
            {
                // Setup is marked done only after initialization succeeds.
                _controller.NeedsInitialSetup = false;
                return "HomeSeer has successfully connected to your SmartThings account. Click Finish to go to manage your SmartThings devices.";
            }
            else
            {
                return "error while initializing with this token. Check the logs for more information";
            }
        }
    }
}
