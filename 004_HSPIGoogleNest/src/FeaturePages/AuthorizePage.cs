/*
 * Registers one callback under "authorize" and handles posts of the authorization code: the code
 * is exchanged for a token, the refresh token is stored on the Controller singleton, the client is
 * started, the devices are read and polling is restarted. Any exception along the way is logged
 * and turned into a warning popup for the page, so the caller always gets a response.
 */
using System;
using System.Collections.Generic;
using Google.Apis.Auth.OAuth2.Responses;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;

namespace HSPI_GoogleNest.FeaturePages
{
    /// <summary>
    /// The page that Google's consent screen sends the user back to with an authorization code:
    /// the code is exchanged for a refresh token, which is saved, and the devices are read.
    /// </summary>
    internal class AuthorizePage : AbstractFeaturePage
    {
        private const string AuthorizeKey = "authorize";

        public override string FileName { get; set; } = "authorize.html";
        public override string Title { get; set; } = "Authorize";

        public AuthorizePage()
        {
            RegisterRequestCallback(AuthorizeKey, Authorize);
        }

        private JsonResponse Authorize(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            try
            {
                Controller controller = Controller.GetInstance();
                // GetAwaiter().GetResult() blocks the callback until the exchange is done and
                // rethrows the task's own exception instead of an AggregateException.
                TokenResponse token = controller.GetTokenFromCode(request.Get("code")).GetAwaiter().GetResult();
                controller.RefreshToken = token.RefreshToken;

                // A false result is turned into an exception so that it reaches the same catch,
                // and the page shows the same kind of warning.
                if (!controller.InitClient())
                {
                    throw new Exception("Cannot read the Google Nest structures, see the log");
                }
                controller.ReadDevices();
                controller.RestartPolling();
                response.PageActions.Add(new FeaturePageAction("set_text", "#status", "Authorized"));
            }
            catch (Exception ex)
            {
                // The message is logged as an error; the full stack trace only at trace level.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                response.PageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            return response;
        }
    }
}
