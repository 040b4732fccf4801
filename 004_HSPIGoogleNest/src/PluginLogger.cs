/*
 * Adapts the Google API client's logging to the plug-in's Logger: BaseLogger hands each message to
 * Log along with its level, and Log picks the matching Logger method. Loggers for other types are
 * built with the same minimum level.
 */
using System;
using Google.Apis.Logging;
using Google.Apis.Util;

namespace HSPI_GoogleNest
{
    /// <summary>
    /// The Google API client's log, written through the plug-in's Logger.
    /// </summary>
    class PluginLogger : BaseLogger
    {
        public PluginLogger(LogLevel minimumLogLevel) : this(minimumLogLevel, null)
        {
        }

        /// <summary>
        /// The type-specific constructor is used only by BuildNewLogger, so every logger built
        /// keeps the first one's minimum level.
        /// </summary>
        private PluginLogger(LogLevel minimumLogLevel, Type forType) : base(minimumLogLevel, SystemClock.Default, forType)
        {
        }

        protected override ILogger BuildNewLogger(Type type) => new PluginLogger(MinimumLogLevel, type);

        protected override void Log(LogLevel logLevel, string formattedMessage)
        {
            switch (logLevel)
            {
                case LogLevel.Error:
                    Logger.LogError(formattedMessage);
                    break;
                case LogLevel.Warning:
                    Logger.LogWarning(formattedMessage);
                    break;
                case LogLevel.Info:
                    Logger.LogInfo(formattedMessage);
                    break;
                // Debug and any level not listed above go to LogDebug.
                default:
                    Logger.LogDebug(formattedMessage);
                    break;
            }
        }
    }
}
