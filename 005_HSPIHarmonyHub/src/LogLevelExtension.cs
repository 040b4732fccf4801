/*
 * Maps between HomeSeer's ELogType and NLog's LogLevel in both directions, so NLog events can be
 * written to the HomeSeer log and HomeSeer settings can set NLog levels.
 */
using NLog;
using HomeSeer.PluginSdk.Logging;

namespace HSPI_HarmonyHub
{
    static class LogLevelExtension
    {
        public static LogLevel ToNLogLevel(this ELogType level)
        {
            switch (level)
            {
                case ELogType.Trace: return LogLevel.Trace;
                case ELogType.Debug: return LogLevel.Debug;
                case ELogType.Info: return LogLevel.Info;
                case ELogType.Warning: return LogLevel.Warn;
                case ELogType.Error: return LogLevel.Error;
            }
            // Any other ELogType value falls back to Info.
            return LogLevel.Info;
        }

        public static ELogType ToELogType(this LogLevel level)
        {
            // NLog's Fatal and Off have no case here and become Info.
            if (level == LogLevel.Trace) return ELogType.Trace;
            else if (level == LogLevel.Debug) return ELogType.Debug;
            else if (level == LogLevel.Info) return ELogType.Info;
            else if (level == LogLevel.Warn) return ELogType.Warning;
            else if (level == LogLevel.Error) return ELogType.Error;
            else return ELogType.Info;
        }
    }
}
