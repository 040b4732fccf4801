/*
 * Carries the numeric error code and message returned by the service; ToString shows both, as
 * "Error Code 5: msg", without a stack trace.
 */
using System;

namespace TuyaApi
{
    public class TuyaException : Exception
    {
        public int Code { get; private set; }

        public TuyaException(string message, int code) : base(message)
        {
            this.Code = code;
        }

        public override string ToString()
        {
            return string.Format("Error Code {0}: {1}", this.Code, this.Message);
        }
    }
}
