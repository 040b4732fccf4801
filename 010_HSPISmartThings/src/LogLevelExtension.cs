/*
 * Converts log levels between HomeSeer's ELogType and NLog's LogLevel in both directions, pairing
 * Trace, Debug, Info, Warn and Error by name.
 */
using HomeSeer.PluginSdk.Logging;
using NLog;

namespace HSPI_SmartThings {
    static class LogLevelExtension {
        public static LogLevel ToNLogLevel(this ELogType level) {
            switch (level) {
                case ELogType.Trace:
                    return LogLevel.Trace;
                case ELogType.Debug:
                    return LogLevel.Debug;
                case ELogType.Info:
                    return LogLevel.Info;
                case ELogType.Warn:
                    return LogLevel.Warn;
                case ELogType.Error:
                    return LogLevel.Error;
                // Any other ELogType value falls back to Info.
                default:
                    return LogLevel.Info;
            }
        }

        /// <summary>
        /// NLog levels with no ELogType counterpart, such as Fatal and Off, map to Info, so
        /// HSTarget writes fatal events as info entries.
        /// </summary>
        public static ELogType ToELogType(this LogLevel level) {
            if (level == LogLevel.Trace)
                return ELogType.Trace;
            else if (level == LogLevel.Debug)
                return ELogType.Debug;
            else if (level == LogLevel.Info)
                return ELogType.Info;
            else if (level == LogLevel.Warn)
                return ELogType.Warn;
            else if (level == LogLevel.Error)
                return ELogType.Error;
            else
                return ELogType.Info;
        }
    }
}
