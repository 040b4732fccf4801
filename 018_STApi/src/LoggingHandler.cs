/*
 * A message handler that sits in the HttpClient pipeline, logs each request and its body before
 * passing it to the inner handler, and then logs the response and its body. Logging happens only
 * when the supplied predicate returns true.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace STApi
{
    public class LoggingHandler : DelegatingHandler
    {
        Action<string> Log;
        Func<bool> NeedLogging;
        public LoggingHandler(HttpMessageHandler innerHandler, Action<string> log, Func<bool> needLogging)
            : base(innerHandler)
        {
            Log = log;
            NeedLogging = needLogging;
        }

        protected async override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request,
                                                                     System.Threading.CancellationToken cancellationToken)
        {
            // The predicate is called again after the send, so a change in between can log a
            // request without its response, or the reverse.
            if (NeedLogging.Invoke())
            {
                string requestText = request.ToString();
                if (!string.IsNullOrEmpty(request.Headers.Authorization?.Parameter))
                {
                    // Every occurrence of the authorization parameter in the request text becomes
                    // "***"; the body logged below is not masked.
                    requestText = requestText.Replace(request.Headers.Authorization.Parameter, "***");
                }
                Log.Invoke("Request:" + requestText);
                if (request.Content != null)
                {
                    Log.Invoke(await request.Content.ReadAsStringAsync());
                }
            }            

            // If the inner handler throws, the exception propagates and nothing is logged for the
            // response.
            HttpResponseMessage response = await base.SendAsync(request, cancellationToken);

            if (NeedLogging.Invoke())
            {
                Log.Invoke("Response:" + response.ToString());
                if (response.Content != null)
                {
                    Log.Invoke(await response.Content.ReadAsStringAsync());
                }
            }

            return response;
        }
    }
}
