using System;
using System.Collections.Generic;

namespace TuyaApi
{
    /// <summary>
    /// Raised when the service answers with an HTTP status other than 200 or with a body that
    /// cannot be read.
    /// </summary>
    public class TuyaHttpException : Exception
    {
        public int StatusCode { get; private set; }

        public string Response { get; private set; }

        public IReadOnlyDictionary<string, IEnumerable<string>> Headers { get; private set; }

        public TuyaHttpException(string message, int statusCode, string response, IReadOnlyDictionary<string, IEnumerable<string>> headers, Exception innerException)
            : base(message, innerException)
        {
            StatusCode = statusCode;
            Response = response;
            Headers = headers;
        }
    }
}
