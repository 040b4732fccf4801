using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Flows;

namespace HSPI_GoogleNest
{
    /// <summary>
    /// The authorization flow's settings with the token endpoint given (Google's unless the INI
    /// file's token_url names another).
    /// </summary>
    class TokenServerInitializer : GoogleAuthorizationCodeFlow.Initializer
    {
        public TokenServerInitializer(string tokenServerUrl)
            : base(GoogleAuthConsts.OidcAuthorizationUrl, tokenServerUrl, GoogleAuthConsts.RevokeTokenUrl)
        {
        }
    }
}
