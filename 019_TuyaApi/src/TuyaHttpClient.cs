/*
 * Calls a cloud HTTP API. Each public method builds a path, and RequestAsync adds the region's
 * base address, signs the request with HMAC-SHA256 over the client id, access token and timestamp,
 * sends it and unwraps the success/result envelope. AccessToken must be set, usually from
 * GetAccessToken, before any method that signs with it. RequestAsync refreshes the token when it
 * has expired, and the setter then raises TokenUpdated. Each async method has a blocking twin that
 * runs it on the thread pool, and the second constructor routes traffic through LoggingHandler so
 * bodies can be written to a caller's log.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;
using System.Threading;
using System.Net.Http;
using Newtonsoft.Json;
using System.Net.Http.Headers;
using System.Linq;
using System.Security.Cryptography;

namespace TuyaApi
{
    /// <summary>
    /// Sits between HttpClient and the real handler, writing the method, the URI and both bodies to
    /// Log whenever NeedLogging returns true.
    /// </summary>
    public class LoggingHandler : DelegatingHandler
    {
        private Action<string> Log;
        private Func<bool> NeedLogging;

        public LoggingHandler(HttpMessageHandler innerHandler, Action<string> log, Func<bool> needLogging)
            : base(innerHandler)
        {
            this.NeedLogging = needLogging;
            this.Log = log;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // NeedLogging is asked again after the response, so logging can switch on or off while
            // a request is in flight.
            if (NeedLogging())
            {
                this.Log("Request:" + request.Method + " " + request.RequestUri);
                if (request.Content != null)
                {
                    // Reads the body as text; for the StringContent that RequestAsync posts, this
                    // can be done and the same bytes are still sent.
                    this.Log(await request.Content.ReadAsStringAsync());
                }
            }


            HttpResponseMessage response = await base.SendAsync(request, cancellationToken);



            if (NeedLogging())
            {
                this.Log("Response:" + response.ToString());
                if (response.Content != null)
                {
                    // Reading here buffers the whole body even though RequestAsync asked for
                    // ResponseHeadersRead; RequestAsync later reads the buffered text again.
                    this.Log(await response.Content.ReadAsStringAsync());
                }

            }

            return response;
        }
    }


    public class TuyaClient
    {
        /// <summary>
        /// A single HttpClient per TuyaClient, reused for every request.
        /// </summary>
        private HttpClient _httpClient;
        private string _clientId;
        /// <summary>
        /// Key for the HMAC in CalcSignature; it is never sent itself.
        /// </summary>
        private string _secret;
        /// <summary>
        /// Prefix for every request path; only the Region setter assigns it.
        /// </summary>
        private string _baseUrl;
        /// <summary>
        /// Both constructors also assign Region, and that assignment is what fills _baseUrl.
        /// </summary>
        private ERegion _region = ERegion.America;
        private Token _accessToken;
        /// <summary>
        /// Raised with null event args whenever AccessToken is assigned, including the automatic
        /// refresh in RequestAsync, so a caller can store the new token.
        /// </summary>
        public event EventHandler TokenUpdated;

        /// <summary>
        /// Plain client with no logging; the region starts as America unless TUYA_API_URL overrides
        /// the address.
        /// </summary>
        public TuyaClient(string clientId, string secret)
        {
            _clientId = clientId;
            _secret = secret;
            _httpClient = new HttpClient();

            this.Region = ERegion.America;
        }

        /// <summary>
        /// Same as the first constructor, but traffic goes through a LoggingHandler that wraps a
        /// new HttpClientHandler.
        /// </summary>
        public TuyaClient(string clientId, string secret, Action<string> log, Func<bool> needLogging) 
        {
            _clientId = clientId;
            _secret = secret;

            var handler = new LoggingHandler(new HttpClientHandler(), log, needLogging);
            _httpClient = new HttpClient(handler);

            this.Region = ERegion.America;
        }

        /// <summary>
        /// Any assignment, even of the same object or null, fires TokenUpdated.
        /// </summary>
        public Token AccessToken 
        {
            get
            {
                return _accessToken;
            }
            set
            {
                _accessToken = value;
                this.TokenUpdated?.Invoke(this, null);
            }
        }

        /// <summary>
        /// Each assignment picks the base address for the region and then reads TUYA_API_URL again,
        /// so the override applies at construction and after every later change.
        /// </summary>
        public ERegion Region
        {
            get 
            {
                return _region;
            }
            set
            {
                _region = value;
                switch (_region)
                {
                    case ERegion.China:
                        _baseUrl = "https://openapi.tuyacn.com";
                        break;
                    case ERegion.America:
                        _baseUrl = "https://openapi.tuyaus.com";
                        break;
                    case ERegion.Europe:
                        _baseUrl = "https://openapi.tuyaeu.com";
                        break;
                }
                // The setting TUYA_API_URL (environment), when set, replaces the region's address.
                var apiUrl = Environment.GetEnvironmentVariable("TUYA_API_URL");
                if (!string.IsNullOrEmpty(apiUrl))
                {
                    _baseUrl = apiUrl;
                }
            }
        }

        /// <summary>
        /// Builds the browser login URL from the base address and client id; the arguments are
        /// inserted as given, without URL encoding.
        /// </summary>
        public string GetAuthCodeUrl(string redirectUrl, string state, string appSchema)
        {
            return String.Format("{0}/login/open/tuya/login/v1/index.html?client_id={1}&redirect_uri={2}&state={3}&app_schema={4}&is_dynamic=true", _baseUrl, _clientId, redirectUrl, state, appSchema);
        }

        /// <summary>
        /// Blocking wrapper: runs the async version on the thread pool and waits for it, and
        /// GetResult rethrows the original exception rather than an AggregateException. The other
        /// blocking wrappers below follow the same pattern.
        /// </summary>
        public Token GetAccessToken(string authCode = "")
        {
            return Task.Run(async () => { return await this.GetAccessTokenAsync(authCode); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// An empty or null authCode requests grant_type=1; otherwise grant_type=2 is sent with the
        /// code in the query. The call is signed without an access token. The result is stamped
        /// with the local time in milliseconds but not stored in AccessToken, so the caller must
        /// assign it.
        /// </summary>
        public async Task<Token> GetAccessTokenAsync(string authCode, CancellationToken cancellationToken = default(CancellationToken))
        {
            string url;
            if (string.IsNullOrEmpty(authCode))
            {
                // authCode is unused here, because the format string has no placeholder.
                url = string.Format("/v1.0/token?grant_type=1", authCode);
            }
            else
            {
                url = string.Format("/v1.0/token?grant_type=2&code={0}", authCode);
            }

            var token = await this.GetRequestAsync<Token>(url, cancellationToken, false);
            token.Timestamp = GetTimestamp();
            return token;
        }

        public Token RefreshAccessToken()
        {
            return Task.Run(async () => { return await this.RefreshAccessTokenAsync(); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Sends the current RefreshToken in the path and signs without the access token, so an
        /// expired token does not block the refresh; AccessToken must not be null. Returns the new
        /// token stamped with the local time and leaves storing it to the caller, as RequestAsync
        /// does.
        /// </summary>
        public async Task<Token> RefreshAccessTokenAsync(CancellationToken cancellationToken = default)
        {
            var url = string.Format("/v1.0/token/{0}", AccessToken.RefreshToken);
            var token = await this.GetRequestAsync<Token>(url, cancellationToken, false);
            token.Timestamp = GetTimestamp();
            return token;
        }

        public UserList GetUserList(string schema, int pageNo, int pageSize)
        {
            return Task.Run(async () => { return await this.GetUserListAsync(schema, pageNo, pageSize); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// pageNo and pageSize go straight into the query; whether more pages exist comes back in
        /// UserList.hasMore.
        /// </summary>
        public async Task<UserList> GetUserListAsync(string schema, int pageNo, int pageSize, CancellationToken cancellationToken = default(CancellationToken))
        {
            var url = string.Format("/v1.0/apps/{0}/users?page_no={1}&page_size={2}", schema, pageNo, pageSize);
            return await this.GetRequestAsync<UserList>(url, cancellationToken);
        }

        public List<Device> GetUserDevices(string userId = "")
        {
            return Task.Run(async () => { return await this.GetUserDevicesAsync(userId); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// An empty or null userId falls back to the Uid of the current AccessToken.
        /// </summary>
        public async Task<List<Device>> GetUserDevicesAsync(string userId = "", CancellationToken cancellationToken = default)
        {
            if (string.IsNullOrEmpty(userId))
            {
                userId = AccessToken.Uid;
            }

            var url = string.Format("/v1.0/users/{0}/devices", userId);
            return await this.GetRequestAsync<List<Device>>(url, cancellationToken);
        }

        public List<DeviceStatus> GetDeviceStatus(string deviceId)
        {
            return Task.Run(async () => { return await this.GetDeviceStatusAsync(deviceId); }).GetAwaiter().GetResult();
        }
        public async Task<List<DeviceStatus>> GetDeviceStatusAsync(string deviceId, CancellationToken cancellationToken = default)
        {
            var url = string.Format("/v1.0/devices/{0}/status", deviceId);
            return await this.GetRequestAsync<List<DeviceStatus>>(url, cancellationToken);
        }

        public List<DeviceStatus> GetDeviceInfo(string deviceId)
        {
            return Task.Run(async () => { return await this.GetDeviceInfoAsync(deviceId); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Fetches the full device record but returns only its status list, or null if the result
        /// was null.
        /// </summary>
        public async Task<List<DeviceStatus>> GetDeviceInfoAsync(string deviceId, CancellationToken cancellationToken = default)
        {
            var url = string.Format("/v1.0/devices/{0}", deviceId);
            var device = await this.GetRequestAsync<Device>(url, cancellationToken);
            return device?.Status;
        }

        public DeviceCategoryFunctions GetDeviceFunctions(string deviceId)
        {
            return Task.Run(async () => { return await this.GetDeviceFunctionsAsync(deviceId); }).GetAwaiter().GetResult();
        }

        public async Task<DeviceCategoryFunctions> GetDeviceFunctionsAsync(string deviceId, CancellationToken cancellationToken = default(CancellationToken))
        {
            var url = string.Format("/v1.0/devices/{0}/functions", deviceId);
            return await this.GetRequestAsync<DeviceCategoryFunctions>(url, cancellationToken);
        }

        public DeviceSpecifications GetDeviceSpecifications(string deviceId)
        {
            return Task.Run(async () => { return await this.GetDeviceSpecificationsAsync(deviceId); }).GetAwaiter().GetResult();
        }

        public async Task<DeviceSpecifications> GetDeviceSpecificationsAsync(string deviceId, CancellationToken cancellationToken = default(CancellationToken))
        {
            var url = string.Format("/v1.0/devices/{0}/specifications", deviceId);
            return await this.GetRequestAsync<DeviceSpecifications>(url, cancellationToken);
        }

        public DeviceCategoryFunctions GetCategoryFunctions(string category)
        {
            return Task.Run(async () => { return await this.GetCategoryFunctionsAsync(category); }).GetAwaiter().GetResult();
        }

        public async Task<DeviceCategoryFunctions> GetCategoryFunctionsAsync(string category, CancellationToken cancellationToken = default)
        {
            var url = string.Format("/v1.0/functions/{0}", category);
            return await this.GetRequestAsync<DeviceCategoryFunctions>(url, cancellationToken);
        }

        public bool ControlDevice(string deviceId, DeviceCommands commands)
        {
            return Task.Run(async () => { return await this.ControlDeviceAsync(deviceId, commands); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Posts the commands as JSON, for example {"commands":[{"code":"x","value":true}]}, and
        /// returns the service's boolean result; a false success flag throws TuyaException instead.
        /// </summary>
        public async Task<bool> ControlDeviceAsync(string deviceId, DeviceCommands commands, CancellationToken cancellationToken = default)
        {
            var url = string.Format("/v1.0/devices/{0}/commands", deviceId);
            return await this.PostRequestAsync<bool>(url, commands, cancellationToken);
        }

        /// <summary>
        /// Milliseconds since 1970-01-01 UTC; for example, one second after the epoch gives 1000.
        /// It is used both for the t header and for Token.Timestamp.
        /// </summary>
        public static long GetTimestamp()
        {
            var unixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            var diff = DateTime.Now.ToUniversalTime() - unixEpoch;
            return (long)diff.TotalMilliseconds;
        }

        /// <summary>
        /// Signs clientId + access token + timestamp, with the token part empty when useAccessToken
        /// is false or no token is set. With clientId "abc", no token and timestamp "1000", the
        /// signed text is "abc1000". The 32-byte digest becomes 64 uppercase hex characters once
        /// BitConverter's dashes are removed, so "0A-FF" becomes "0AFF".
        /// </summary>
        private string CalcSignature(string timestamp, bool useAccessToken)
        {
            string stringToSign = string.Format("{0}{1}{2}", _clientId, useAccessToken && this.AccessToken != null ? this.AccessToken.AccessToken : "", timestamp);
            var encoding = new System.Text.ASCIIEncoding();

            // ASCII encoding turns any non-ASCII character in the secret or in the signed text
            // into '?'.
            byte[] keyByte = encoding.GetBytes(_secret);
            byte[] messageBytes = encoding.GetBytes(stringToSign);

            var hmacsha256 = new HMACSHA256(keyByte);
            byte[] hashMessage = hmacsha256.ComputeHash(messageBytes);

            return BitConverter.ToString(hashMessage).Replace("-", "").ToUpper();
        }

        private async Task<T> GetRequestAsync<T>(string urlPath, CancellationToken cancellationToken, bool useAccessToken = true)
        {
            return await this.RequestAsync<T>("GET", urlPath, null, cancellationToken, useAccessToken);
        }

        private async Task<T> PostRequestAsync<T>(string urlPath, object content, CancellationToken cancellationToken, bool useAccessToken = true)
        {
            return await this.RequestAsync<T>("POST", urlPath, content, cancellationToken, useAccessToken);
        }

        /// <summary>
        /// Envelope of every reply: a success flag, the server time t, the typed result, and an
        /// error code and message that are used when success is false.
        /// </summary>
        public class Response<T>
        {
            [JsonProperty("success")]
            public bool Success { get; set; }
            [JsonProperty("t")]
            public long Timestamp { get; set; }
            [JsonProperty("result")]
            public T Result { get; set; }
            [JsonProperty("code")]
            public int Code { get; set; }
            [JsonProperty("msg")]
            public string Message { get; set; }
        }

        /// <summary>
        /// Order matters: the token is refreshed before the signature is computed, so both the sign
        /// and access_token headers use the new token. The refresh calls back here with
        /// useAccessToken false, so it does not recurse. AccessToken must be non-null whenever
        /// useAccessToken is true.
        /// </summary>
        private async Task<T> RequestAsync<T>(string method, string urlPath, object postContent, CancellationToken cancellationToken, bool useAccessToken = true)
        {
            if (useAccessToken)
            {
                if (AccessToken.IsExpired())
                {
                    AccessToken = await this.RefreshAccessTokenAsync();
                }
            }

            var url = string.Format("{0}{1}", _baseUrl, urlPath);
            using (var request = new HttpRequestMessage())
            {
                if (method == "POST")
                {
                    var httpContent = new StringContent(JsonConvert.SerializeObject(postContent));
                    httpContent.Headers.ContentType = MediaTypeHeaderValue.Parse("application/json");
                    request.Content = httpContent;
                    request.Method = new HttpMethod("POST");
                }
                else
                {
                    request.Method = new HttpMethod("GET");
                }
                // The same timestamp string goes into the signature and the t header, so the two
                // match.
                var timestamp = GetTimestamp().ToString();
                request.Headers.Add("client_id", _clientId);
                request.Headers.Add("sign", CalcSignature(timestamp, useAccessToken));
                request.Headers.Add("t", timestamp);
                request.Headers.Add("sign_method", "HMAC-SHA256");

                if (useAccessToken)
                {
                    request.Headers.Add("access_token", AccessToken.AccessToken);
                }

                request.RequestUri = new Uri(url, UriKind.RelativeOrAbsolute);

                // With ResponseHeadersRead the call returns once the headers arrive; the body is
                // read below according to the status, and the finally block disposes the response
                // after any read.
                var response = await _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(false);
                try
                {

                    // Response headers go in first, then content headers, which replace any header
                    // of the same name; the map is attached to TuyaHttpException.
                    var headers = response.Headers.ToDictionary(header => header.Key, header => header.Value);
                    if (response.Content != null && response.Content.Headers != null)
                    {
                        foreach (var header in response.Content.Headers)
                            headers[header.Key] = header.Value;
                    }


                    // Only status 200 yields a result, while 401, 403 and any other status throw
                    // TuyaHttpException with the raw body. A 200 can still fail: a false success
                    // flag in the envelope throws TuyaException with the service's code and
                    // message.
                    switch (((int)response.StatusCode).ToString())
                    {
                        case "200":
                            var responseString = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                            Response<T> result = null;
                            try
                            {
                                result = JsonConvert.DeserializeObject<Response<T>>(responseString);
                            }
                            catch (Exception exception)
                            {
                                // Wraps parse errors, including a missing body, together with the
                                // status, the raw text and the headers.
                                throw new TuyaHttpException("Could not deserialize the response body.", (int)response.StatusCode, responseString, headers, exception);
                            }

                            if (!result.Success)
                            {
                                throw new TuyaException(result.Message, result.Code);
                            }

                            // Result was already parsed, so disposing the response in finally does
                            // not affect it.
                            return result.Result;
                        case "401":
                            var responseData401 = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                            throw new TuyaHttpException("Not authenticated", (int)response.StatusCode, responseData401, headers, null);
                        case "403":
                            var responseData403 = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                            throw new TuyaHttpException("Not authorized", (int)response.StatusCode, responseData403, headers, null);
                        default:
                            var responseData = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                            throw new TuyaHttpException("Unexpected error", (int)response.StatusCode, responseData, headers, null);
                    }
                }
                finally
                {
                    // This disposal runs on the return path and on every throw above.
                    if (response != null)
                    {
                        response.Dispose();
                    }
                }
            }
        }
    }

    /// <summary>
    /// Selects which regional base address the Region setter uses.
    /// </summary>
    public enum ERegion
    {
        China,
        America,
        Europe
    }


}
