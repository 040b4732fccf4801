using System;

namespace QuareVio
{
    /// <summary>
    /// Writes messages or exceptions to log. Logging can be turned off, but object tag is always included for
    /// convenience. An assembly self should also implement it's own variation of LogDebug
    /// so that Logging can be controlled app wide.
    /// </summary>
    public static class Logging
    {
        /// <summary>
        /// Flag to prevent logging in release
        /// </summary>
        public static bool LogDebug { get; set; } = true;

        /// <summary>
        /// Write calling module and the message to debug console
        /// </summary>
        /// <param name="caller">Name of the calling module</param>
        /// <param name="message">Details of the message</param>
        public static void Log(this string caller, string message)
        {
            DoLog(caller, message);
        }

        /// <summary>
        /// Write calling module and the message to debug console
        /// </summary>
        /// <param name="caller">Calling module</param>
        /// <param name="message">Details of the message</param>
        public static void Log(this object caller, string message)
        {
            // A null caller throws NullReferenceException here, whereas the string overload passes
            // a null tag straight through.
            DoLog(caller.GetType().ToString(), message);
        }

        /// <summary>
        /// Write exception details to debug console
        /// </summary>
        /// <param name="exception">Exception that occurred</param>
        /// <param name="message">Optional message to include in log</param>
        public static void Log(this Exception exception, string message = "")
        {
            // The exception's runtime type name becomes the tag. When no message is given, or it
            // is blank, the output starts with Source; otherwise the message comes first, followed
            // by " -- ".
            DoLog(exception.GetType().ToString(),
                string.IsNullOrWhiteSpace(message)
                    ? exception.Source + " : " + exception.Message + " : \n\r " + exception.StackTrace
                    : message + " -- " + exception.Source + " : " + exception.Message + " : \n\r " +
                      exception.StackTrace);
        }

        /// <summary>
        /// No caller in this file passes isTimeStamped, so every line comes out as "tag : message"
        /// with no time.
        /// </summary>
        private static void DoLog(string tag, string message, bool isTimeStamped = false)
        {
            // Checked on every call, so turning LogDebug off takes effect at once for all
            // overloads, including exception logging.
            if (!LogDebug) { return; }

            // The timestamp format "hh" is a 12-hour clock, so 13:05 and 01:05 print the same.
            Console.WriteLine(isTimeStamped
                ? $"{tag} : {DateTime.Now:hh:mm:ss:ffff} : {message}"
                : tag + " : " + message);
        }
    }
}
